// Stand-in for the parts of ASP.NET Web API OData v3 (the Microsoft.AspNet.WebApi.OData package with
// Microsoft.Data.Edm), which are not served: the entity data model types, the untyped entity
// objects and collection, the query options ($skip, $top, $orderby, $filter read from the request)
// and the OData properties of a request, with only the members that 093 RestApi calls.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Net.Http;
using System.Web;
using Microsoft.Data.Edm;
using System.Web.Http.OData.Routing;

namespace Microsoft.Data.Edm
{
    public interface IEdmType { }
    public interface IEdmModel { }
    public interface IEdmTypeReference { IEdmType Definition { get; } }
    public interface IEdmEntityType : IEdmType { string Name { get; } }
    public interface IEdmEntityTypeReference : IEdmTypeReference { }
    public interface IEdmCollectionType : IEdmType { IEdmTypeReference ElementType { get; } }
    public interface IEdmCollectionTypeReference : IEdmTypeReference { }

    public static class EdmTypeSemantics
    {
        public static IEdmEntityTypeReference AsEntity(this IEdmTypeReference oType)
        {
            return oType as IEdmEntityTypeReference ?? new Library.EdmEntityTypeReference((IEdmEntityType)oType.Definition, true);
        }
    }
}

namespace Microsoft.Data.Edm.Library
{
    public class EdmModel : IEdmModel { }

    public class EdmEntityType : IEdmEntityType
    {
        public EdmEntityType(string sNamespace, string sName) { Namespace = sNamespace; Name = sName; }
        public string Namespace { get; }
        public string Name { get; }
    }

    public class EdmEntityTypeReference : IEdmEntityTypeReference
    {
        /// <summary>
        /// This stub drops bNullable; the library's EdmEntityTypeReference keeps it and reports it
        /// through IsNullable.
        /// </summary>
        public EdmEntityTypeReference(IEdmEntityType oType, bool bNullable) { Definition = oType; }
        public IEdmType Definition { get; }
    }

    public class EdmCollectionType : IEdmCollectionType
    {
        public EdmCollectionType(IEdmTypeReference oElementType) { ElementType = oElementType; }
        public IEdmTypeReference ElementType { get; }
    }

    public class EdmCollectionTypeReference : IEdmCollectionTypeReference
    {
        public EdmCollectionTypeReference(IEdmCollectionType oType, bool bNullable) { Definition = oType; }
        public IEdmType Definition { get; }
    }
}

namespace System.Web.Http.OData
{
    public interface IEdmEntityObject { }

    /// <summary>An untyped entity: its type and the property values set on it, in order.</summary>
    public class EdmEntityObject : IEdmEntityObject
    {
        readonly Dictionary<string, object> moValues = new Dictionary<string, object>();
        public EdmEntityObject(IEdmEntityTypeReference oType) { EntityType = oType; }
        public IEdmEntityTypeReference EntityType { get; }
        public IEnumerable<string> GetChangedPropertyNames() { return moValues.Keys; }

        /// <summary>
        /// This stub stores any name and always returns true; the library's EdmEntityObject returns
        /// false for a name that is not a property of its entity type.
        /// </summary>
        public bool TrySetPropertyValue(string sName, object oValue)
        {
            moValues[sName] = oValue;
            return true;
        }

        public bool TryGetPropertyValue(string sName, out object oValue) { return moValues.TryGetValue(sName, out oValue); }
    }

    public class EdmEntityObjectCollection : Collection<IEdmEntityObject>
    {
        public EdmEntityObjectCollection(IEdmCollectionTypeReference oType) { CollectionType = oType; }
        public IEdmCollectionTypeReference CollectionType { get; }
    }

    public class ODataQueryContext
    {
        public ODataQueryContext(IEdmModel oModel, IEdmType oElementClrType) { Model = oModel; ElementType = oElementClrType; }
        public IEdmModel Model { get; }
        public IEdmType ElementType { get; }
    }
}

namespace System.Web.Http.OData.Routing
{
    public class ODataPath
    {
        public ODataPath(IEdmType oEdmType) { EdmType = oEdmType; }
        public IEdmType EdmType { get; }
    }
}

namespace System.Web.Http.OData.Extensions
{
    public class HttpRequestMessageProperties
    {
        public IEdmModel Model { get; set; }
        public ODataPath Path { get; set; }
        public Uri NextLink { get; set; }
        public long? TotalCount { get; set; }
    }

    public static class HttpRequestMessageExtensions
    {
        const string msKey = "System.Web.Http.OData.Properties";

        public static HttpRequestMessageProperties ODataProperties(this HttpRequestMessage oRequest)
        {
            if (!oRequest.Properties.TryGetValue(msKey, out object oProps))
                oRequest.Properties[msKey] = oProps = new HttpRequestMessageProperties();
            return (HttpRequestMessageProperties)oProps;
        }
    }
}

namespace System.Web.Http.OData.Query
{
    public class SkipQueryOption { public int Value; public string RawValue; }
    public class TopQueryOption { public int Value; public string RawValue; }
    public class OrderByQueryOption { public string RawValue; }
    public class FilterQueryOption { public string RawValue; }

    /// <summary>The system query options of the request's URI; an option not given is null.</summary>
    public class ODataQueryOptions
    {
        public ODataQueryOptions(ODataQueryContext oContext, HttpRequestMessage oRequest)
        {
            Context = oContext;
            var oQuery = HttpUtility.ParseQueryString(oRequest.RequestUri.Query);
            if (oQuery["$skip"] != null) Skip = new SkipQueryOption { RawValue = oQuery["$skip"], Value = int.Parse(oQuery["$skip"]) };
            if (oQuery["$top"] != null) Top = new TopQueryOption { RawValue = oQuery["$top"], Value = int.Parse(oQuery["$top"]) };
            if (oQuery["$orderby"] != null) OrderBy = new OrderByQueryOption { RawValue = oQuery["$orderby"] };
            if (oQuery["$filter"] != null) Filter = new FilterQueryOption { RawValue = oQuery["$filter"] };
        }

        public ODataQueryContext Context { get; }
        public SkipQueryOption Skip { get; }
        public TopQueryOption Top { get; }
        public OrderByQueryOption OrderBy { get; }
        public FilterQueryOption Filter { get; }
    }
}

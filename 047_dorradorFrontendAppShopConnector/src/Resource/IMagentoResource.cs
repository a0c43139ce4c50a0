/*
 * Declares the generic contract for Magento entity resources: fetch one by id or a filtered list,
 * create, update and delete, mostly with an optional store view code.
 */
using dorrador.FrontendApp.ShopConnectorMagento.V2_3.Entities;
using dorrador.FrontendApp.ShopConnectorMagento.V2_3.Entities.Tools;
using System.Collections.Generic;

namespace dorrador.FrontendApp.ShopConnectorMagento.V2_3.Resource
{
    internal interface IMagentoResource<TEntity> where TEntity : class
    {
        TEntity GetOne(int id, string storeViewCode = null);
        List<TEntity> GetList(SearchCriteria searchCriteria);
        TEntity Create(TEntity entity, string storeViewCode = null);
        bool Delete(TEntity entity);
        /// <summary>
        /// Update takes the target id separately from the entity data.
        /// </summary>
        TEntity Update(int id, TEntity entity, string storeViewCode = null);
    }
}

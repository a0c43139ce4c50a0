using System;

namespace dorraDor.FrontendSystem.Permission
{
  /// <summary>Wraps an error raised while building a permission tree.</summary>
  public class dorraDorException : Exception
  {
    public dorraDorException(Exception oInner) : base(oInner.Message, oInner) { }
  }
}

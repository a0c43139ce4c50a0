/*
 * Attribute usable only on classes; its two strings are set once by the constructor and exposed
 * through get-only properties.
 */
using System;

namespace dorraDor.FrontendSystem.Permission
{
  /// <summary>Version and source-revision stamp of a class.</summary>
  [AttributeUsage(AttributeTargets.Class)]
  public sealed class VersionInfoAttribute : Attribute
  {
    public string sVersion { get; }
    public string sRevision { get; }

    /// <summary>
    /// Stores both arguments as given, with no check, so null or empty values pass through.
    /// </summary>
    public VersionInfoAttribute(string sVersion, string sRevision)
    {
      this.sVersion = sVersion;
      this.sRevision = sRevision;
    }
  }
}

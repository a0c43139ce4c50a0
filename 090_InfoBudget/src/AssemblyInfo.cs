using System;
using System.Reflection;
using System.Runtime.InteropServices;

//
// General Information about an assembly is controlled through the following
// set of attributes. Change these attribute values to modify the information
// associated with an assembly.
//
[assembly: ComVisible(true)]
[assembly: AssemblyTitle("")]
[assembly: AssemblyDescription("dorrador® Infoeditor Budget 10")]
[assembly: Guid("D673BCEC-A181-432B-9B74-90B0881B9BE9")]
#if !PREVIEW
[assembly: AssemblyVersion("3.0.0.0")]
#else
[assembly: AssemblyVersion("0.0.0.0")]
#endif

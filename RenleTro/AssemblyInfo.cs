using System.Reflection;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

// General Information about an assembly is controlled through the following
// set of attributes. Change these attribute values to modify the information
// associated with an assembly.

// Review the values of the assembly attributes

[assembly: System.Reflection.AssemblyTitleAttribute("RenleTro")]
[assembly: System.Reflection.AssemblyDescriptionAttribute("")]
[assembly: System.Reflection.AssemblyCompanyAttribute("Example Soft Ltd.")]
[assembly: System.Reflection.AssemblyProductAttribute("RenleTro")]
[assembly: System.Reflection.AssemblyCopyrightAttribute("Copyright © Example Soft Ltd. 2020")]
[assembly: System.Reflection.AssemblyTrademarkAttribute("")]
[assembly: System.Runtime.InteropServices.ComVisibleAttribute(false)]

[assembly: System.Reflection.AssemblyVersionAttribute("1.0.20212.40")]
[assembly: System.Reflection.AssemblyFileVersionAttribute("1.0.20212.40")]

using System;
using System.Reflection;
using System.Runtime.InteropServices;

// General Information about an assembly is controlled through the following 
// set of attributes. Change these attribute values to modify the information
// associated with an assembly.
[assembly: AssemblyTitle("HSPI_DDWRT_Uninstall")]
[assembly: AssemblyDescription("")]
[assembly: AssemblyCompany("Example Vendor")]
[assembly: AssemblyProduct("HSPI_DDWRT_Uninstall")]
[assembly: AssemblyCopyright("Copyright © Example Vendor 2016")]
[assembly: AssemblyTrademark("")]
[assembly: ComVisible(false)]
[assembly: System.Runtime.InteropServices.GuidAttribute("5320E292-7722-43C3-AE0A-44B2485B6E0E")]

// Version information for an assembly consists of the following four values:
//
//      Major Version
//      Minor Version 
//      Build Number
//      Revision
//
[assembly: AssemblyVersion("1.0.0.0")]
[assembly: AssemblyFileVersion("2.3.19.0")]

using System;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Security.Permissions;

// General Information about an assembly is controlled through the following set of attributes.
// Change these attribute values to modify the information associated with an assembly.

// Review the values of the assembly attributes
#if !(__MonoCS__)

[assembly:AssemblyTitle ("DatabaseConverter")]
[assembly:AssemblyDescription ("")]
[assembly:AssemblyConfiguration ("")]
[assembly:AssemblyCompany ("Contoso")]
[assembly:AssemblyProduct ("DatabaseConverter")]
[assembly:AssemblyCopyright ("Copyright © Contoso 2014")]
[assembly:AssemblyTrademark ("")]

[assembly:ComVisible (false)]

// The following GUID is for the ID of the typelib if this project is exposed to COM
[assembly:Guid ("B69EC703-D16A-42A3-BEE8-80B8DAA2F107")]

// Version information for an assembly consists of the following four values:
//
//      Major Version
//      Minor Version 
//      Build Number
//      Revision
//

[assembly:AssemblyVersion ("2.1.1.20307")]
#endif

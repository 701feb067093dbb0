Imports System.Reflection

'Information about this assembly is defined by the following attributes.
'Change them to the values specific to your project.

<Assembly: AssemblyTitle("ZenroRo.WellaVan.Transfer.Client")> 
<Assembly: AssemblyDescription("")> 
<Assembly: AssemblyCompany("Fabrikam Controls, Inc.")> 
<Assembly: AssemblyProduct("WellaVan: Transfer")> 
<Assembly: AssemblyCopyright("Copyright © Fabrikam Controls, Inc. 2016-2022")>
<Assembly: AssemblyTrademark("")> 

'The assembly version has the format {Major}.{Minor}.{Build}.{Revision}.
<Assembly: AssemblyVersion("2.4.10.2083")> 
<Assembly: AssemblyFileVersion("2.4.10.2083")> 

<Assembly: Diagnostics.CodeAnalysis.SuppressMessage("Globalization", "CA1303:Do not pass literals as localized parameters", MessageId:="System.Windows.MessageBox.Show(System.String)")> 
<Assembly: CLSCompliant(False)> 

using System.Reflection;
using System.Runtime.InteropServices;
using System.Diagnostics.CodeAnalysis;
using SqlNormalization;

[assembly: AssemblyTitle("CData ADO.NET Provider for Microsoft Power BI XMLA 2025")]
[assembly: AssemblyDescription("CData ADO.NET Data Provider for Microsoft Power BI XMLA")]
[assembly: AssemblyConfiguration("")]
[assembly: AssemblyCompany("CData Software, Inc.")]
[assembly: AssemblyProduct("CData ADO.NET Provider for Microsoft Power BI XMLA")]
[assembly: AssemblyCopyright("Copyright (c) 2013 - 2024 CData Software, Inc. - All rights reserved.")]
[assembly: AssemblyTrademark("")]
[assembly: AssemblyCulture("")]
[assembly: AssemblyVersion("25.0.0.40")]
[assembly: AssemblyFileVersion("25.0.0.40")]
[assembly: ComVisible(false)]
// The strong-name key file is not in the project: the assembly is built unsigned.
#if STRONG_NAME
[assembly: AssemblyKeyFile("CData.ADO.NET.PowerBIXMLA.25.snk")]
#endif

#if WINFORM_DESIGN
#else
[assembly: AssemblyLicense(
"LICENSE_DATA_PLACEHOLDER"
)]
#endif

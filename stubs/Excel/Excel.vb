' PLACEHOLDER
Namespace Microsoft.Office.Interop.Excel
End Namespace

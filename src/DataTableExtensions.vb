Imports System.Runtime.CompilerServices

''' <summary>
''' DataTable.AsDataView for Mono, whose System.Data.DataSetExtensions throws "Operation is not supported
''' on this platform" for it. Declared in the root namespace, so the pages' AsDataView() calls bind here first.
''' </summary>
Public Module DataTableExtensions
    <Extension()>
    Public Function AsDataView(ByVal table As DataTable) As DataView
        Return New DataView(table)
    End Function
End Module

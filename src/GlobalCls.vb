''' <summary>
''' The header table of the lay-away documents, as LayawayForm reads its custom fields for it.
''' </summary>
Public Class GlobalCls
    Public Const g_TableName As String = "invoiceh"
End Class

''' <summary>
''' The list of records that SIA collects and sends in order (Items: Add, Count, Item, Clear).
''' </summary>
Public Class ListCmp
    Public ReadOnly Items As New System.Collections.Generic.List(Of String)
End Class

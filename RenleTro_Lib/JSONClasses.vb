''' <summary>
''' The JSON answers of PellenoUtils, one class a web method.
''' </summary>
Public Class ClientDataJSON
    Public Property status As String
    Public Property query As String
    Public Property count As Integer
    Public Property clientes As DataTable
    Public Property oficinas As DataTable
    Public Property oficina As String
End Class

''' <summary>
''' Written by TicketToHS: folioTicket echoes the input as received, and folioHojaServicio holds the
''' sheet type followed by the eight-character ticket folio whenever that value was not blanked.
''' </summary>
Public Class TicketToHsJSON
    Public Property status As String
    Public Property folioTicket As String
    Public Property folioHojaServicio As String
    Public Property msg As String
End Class

''' <summary>
''' Written by GetDataTables; status is 200 only when all three tables have rows.
''' </summary>
Public Class siePellenoDataTablesJSON
    Public Property status As String
    Public Property msg As String
    Public Property servicios As DataTable
    Public Property sistemas As DataTable
    Public Property asesores As DataTable
End Class

''' <summary>
''' Written by ValidateFolioCliente; estatus is True only when a matching sale row exists.
''' </summary>
Public Class FolioClienteStatus
    Public Property mensaje As String
    Public Property estatus As Boolean
End Class

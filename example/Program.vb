''' <summary>
''' Queries each address on the command line with AKSNMP, waits a few seconds for the replies, and
''' prints each reply's decoded model and each error.
''' </summary>
Module Program
    Private WithEvents SNMP As New AKSNMP

    Sub Main(ByVal Args() As String)
        For Each IP As String In Args
            SNMP.Ping(IP)
        Next
        Threading.Thread.Sleep(3000)
        SNMP.Close()
    End Sub

    Private Sub Found(ByVal Model As AKSNMP.sModel, ByVal IP As String) Handles SNMP.onDataArrival
        Console.WriteLine(IP & ": Model " & Model.Model & vbLf &
                          "  Description " & Model.Description & vbLf &
                          "  Host " & Model.Host & ", Device " & Model.Device & vbLf &
                          "  Release " & Model.Release & ", Version " & Model.Version & vbLf &
                          "  NPorts " & Join(Model.NPorts, ",") & ", SPorts " & Join(Model.SPorts, ",") &
                          ", UpdateFile " & Model.UpdateFile)
    End Sub

    Private Sub Failed(ByVal Description As String) Handles SNMP.onError
        Console.WriteLine("Error: " & Description)
    End Sub
End Module

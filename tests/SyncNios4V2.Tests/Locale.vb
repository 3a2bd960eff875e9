''' <summary>
''' A new Access file (through the OLE DB stand-in) opened by a new CSyncNios4, as TriggerNios4 opens one.
''' </summary>
Public Module Locale

    Public Function NuovoSync() As CSyncNios4
        Dim Percorso As String = Path.Combine(Directory.CreateTempSubdirectory("nios4").FullName, "db.mdb")
        File.WriteAllBytes(Percorso, New Byte() {})
        Dim Connessione As New OleDbConnection With {.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & Percorso}
        Connessione.Open()
        Dim Sync As New CSyncNios4
        Sync.SetConnection(Connessione)
        Assert.True(Sync.DB.CheckDatabase())
        Return Sync
    End Function

    Public Function NuovoDB() As CDatabaseNios4
        Return NuovoSync().DB
    End Function

    Public Function Conta(DB As CDatabaseNios4, SQL As String) As Integer
        Return DB.GetSQL(SQL).Rows.Count
    End Function

End Module

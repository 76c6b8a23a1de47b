' Stands in for the maker's framework (CBS_Config), which can't be had: the database setting.
Namespace WELNONOFRW.FRW.CBS_Config
    Public Class CBS_Config
        ''' <summary>The connection string of the SQLite database, from the setting LOCKER_CNSTR.</summary>
        Public Function GetCnStr() As String
            Dim strCn As String = Environment.GetEnvironmentVariable("LOCKER_CNSTR")
            If String.IsNullOrEmpty(strCn) Then strCn = "Data Source=locker.db"
            Return strCn
        End Function
    End Class
End Namespace

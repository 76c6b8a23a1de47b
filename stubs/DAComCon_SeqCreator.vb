' Stands in for the maker's framework (TTSeqCreator), which can't be had: a counter per purpose,
' shared by all branches, in FRW_tSeq, on the key's connection where one is open, else on its own.
Imports TTDataAccess.FRW.TTDataAccess
Imports UnAuth = WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized

Namespace WELNONOFRW.FRW.TTSeqCreator
    Public Class DAComCon_SeqCreator
        Private ReadOnly objTxn As New DAComCon

        ''' <summary>The next free value, as XML with a Value column; takes nothing.</summary>
        Public Function GetNextValue(ByVal strKey As String, ByVal strPurpose As String, ByVal strBrID As String) As String
            Return OnConnection(strKey, Function() SeqXML(NextFree(strKey, strPurpose), "0"))
        End Function

        ''' <summary>
        ''' Takes strValue when it is the next free value (Changed "0"), else takes the next free
        ''' value (Changed "1"); Value is the one taken.
        ''' </summary>
        Public Function SetNextValue(ByVal strKey As String, ByVal strValue As String, ByVal strPurpose As String, ByVal strX As String, ByVal strBrID As String) As String
            Return OnConnection(strKey,
                Function()
                    Dim lngNext As Long = NextFree(strKey, strPurpose)
                    UnAuth.Execute(strKey, "INSERT INTO FRW_tSeq (Purpose, LastValue) VALUES (@Purpose, @Value) ON CONFLICT (Purpose) DO UPDATE SET LastValue = @Value",
                                   "@Purpose", strPurpose, "@Value", lngNext)
                    Return SeqXML(lngNext, If(strValue = lngNext.ToString(), "0", "1"))
                End Function)
        End Function

        Private Function OnConnection(ByVal strKey As String, ByVal fnSeq As Func(Of String)) As String
            Dim blnOwn As Boolean = objTxn.FuncCreateConnection(strKey, New CBS_Config.CBS_Config().GetCnStr())
            Try
                Return fnSeq()
            Finally
                If blnOwn Then objTxn.FuncCloseConnection(strKey)
            End Try
        End Function

        Private Function NextFree(ByVal strKey As String, ByVal strPurpose As String) As Long
            Dim dt As DataTable = objTxn.FuncGetTable(strKey, "SEQ", "SELECT LastValue FROM FRW_tSeq WHERE Purpose = @Purpose", "@Purpose", strPurpose)
            Return If(dt.Rows.Count = 0, 1, CLng(dt.Rows(0)("LastValue")) + 1)
        End Function

        Private Function SeqXML(ByVal lngValue As Long, ByVal strChanged As String) As String
            Return "<SEQ><NEXT><Value>" & lngValue & "</Value><Changed>" & strChanged & "</Changed></NEXT></SEQ>"
        End Function
    End Class
End Namespace

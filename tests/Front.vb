Imports System.Globalization
Imports System.Threading
Imports Microsoft.Data.Sqlite

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Plays the front end: a screen's files, its request XML, what the reply holds, and a new database.</summary>
Public Class Front
    Public Sub New()
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-GB")
    End Sub

    ''' <summary>
    ''' A new database from the shipped DDL with a few reference rows: branches 001 and 002, menus
    ''' without a checker (LCKTYP, LCKOPR, LCKACC) and with one (LCKTYPC, LCKOPRC, LCKACCC),
    ''' product LCK01 and customer C001 with a home address.
    ''' </summary>
    Protected Shared Sub NewDatabase()
        Dim strFile As String = Path.Combine(Path.GetTempPath(), "locker-" & Guid.NewGuid().ToString("N") & ".db")
        Environment.SetEnvironmentVariable("LOCKER_CNSTR", "Data Source=" & strFile)
        Exec(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "Data", "Locker.sql")) & File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "Framework.sql")) &
             "INSERT INTO SYS_tBranch VALUES ('001', 'Main Branch'), ('002', 'City Branch');" &
             "INSERT INTO LON_tPrdMst VALUES ('LCK01', 'Small Locker', 12, 'LCKACC');" &
             "INSERT INTO LON_tPrdCharges VALUES ('LCK01', 'C1', 'Rent'), ('LCK01', 'C2', 'Key deposit');" &
             "INSERT INTO SYS_tMenu VALUES ('LCKTYP', 'Locker types', '', 'N'), ('LCKTYPC', 'Locker types', '', 'Y')," &
             "('LCKOPR', 'Locker operations', 'LCK01', 'N'), ('LCKOPRC', 'Locker operations', 'LCK01', 'Y')," &
             "('LCKACC', 'Locker accounts', 'LCK01', 'N'), ('LCKACCC', 'Locker accounts', 'LCK01', 'Y');" &
             "INSERT INTO CUS_tCusMst VALUES ('C001', 'A Holder', '01-01-1980', '001');" &
             "INSERT INTO SAM_tAddDetl (PURPOSE, ID, SUBID, ADDTYPE, ADDRESS1, CITY, APPROVE) VALUES ('CUS', 'C001', '1', 'HOME', '1 High Street', 'Town', 'Y');")
    End Sub

    ''' <summary>Runs SQL on the test database and answers the first value of its first row ("" when none).</summary>
    Protected Shared Function Exec(ByVal strSql As String) As String
        Using cn As New SqliteConnection(Environment.GetEnvironmentVariable("LOCKER_CNSTR"))
            cn.Open()
            Using cmd As New SqliteCommand(strSql, cn)
                Return Convert.ToString(cmd.ExecuteScalar())
            End Using
        End Using
    End Function

    Public Shared Function ScreenFile(ByVal strName As String) As String
        Return File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "Data", "Screens", strName))
    End Function

    ''' <summary>A request of the screen's front end; Detail holds the DETAIL's tables.</summary>
    Public Shared Function Request(ByVal strMnu As String, ByVal strOprtn As String, ByVal Detail As XElement, Optional ByVal strUsr As String = "MAKER1", Optional ByVal strBr As String = "001") As String
        Static intSeq As Integer
        intSeq += 1
        Dim ent As New XElement("ENTITY",
            New XElement("evMnuId", strMnu), New XElement("evUsrId", strUsr),
            New XElement("evDateTime", "15-01-2026 10:00:" & intSeq.ToString("000")), New XElement("evUsrBrwLang", "en-US"),
            New XElement("evOprtnTag", strOprtn), New XElement("evBrId", strBr), New XElement("evScrId", strMnu & "SCR"),
            New XElement("evBusnsDt", "15-01-2026"), New XElement("evBrCyId", "INR"))
        Return New XElement("MESSAGE", ent, Detail, New XElement("ERRMSG")).ToString()
    End Function

    Public Shared Function Detail(ByVal ParamArray Tables() As Object) As XElement
        Return New XElement("DETAIL", Tables)
    End Function

    ''' <summary>A table row from "Column=value" pairs.</summary>
    Public Shared Function Row(ByVal strTable As String, ByVal ParamArray Pairs() As String) As XElement
        Return New XElement(strTable, Pairs.Select(Function(p) New XElement(p.Split("="c)(0), p.Substring(p.IndexOf("="c) + 1))))
    End Function

    Public Shared Function Value(ByVal strReply As String, ByVal strTable As String, ByVal strColumn As String) As String
        Return XElement.Parse(strReply).Element("DETAIL").Element(strTable).Element(strColumn).Value
    End Function

    Public Shared Function Entity(ByVal strReply As String, ByVal strName As String) As String
        Return XElement.Parse(strReply).Element("ENTITY").Element(strName).Value
    End Function

    Public Shared Function Codes(ByVal strReply As String) As String
        Return String.Join(",", XElement.Parse(strReply).Element("ERRMSG").Elements("MSG").Select(Function(m) m.Attribute("CODE").Value))
    End Function
End Class

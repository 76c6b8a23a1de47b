Imports System.Globalization
Imports System.Threading

''' <summary>
''' Plays the front end of one screen: LockerExample OM_Class [--parent MNU parent.xml] Method[:arg[:arg]] request.xml ...
''' The OM object is made once, given its screen's files, and each method is called on it in order.
''' </summary>
Module Program
    ''' <summary>
    ''' Returns 2 when the arguments are too few and 0 once every step has run. The arguments are
    ''' read in order: the class name, an optional parent triple, then pairs of a method spec and a
    ''' request file.
    ''' </summary>
    Function Main(ByVal args() As String) As Integer
        ' Fixes the thread culture so that dates and numbers which the called code parses or
        ' formats use en-GB rules, with the day before the month, on any machine.
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-GB")
        If args.Length < 3 Then
            Console.WriteLine("usage: LockerExample OM_Class [--parent MNU parent.xml] Method[:arg[:arg]] request.xml ...")
            Return 2
        End If
        ' The last argument True makes an unknown class name throw instead of giving Nothing.
        ' objOM is Object, so every member below is bound late at run time.
        Dim objOM As Object = Activator.CreateInstance(Type.GetType("WELNONO.OM_Locker." & args(0) & ", WELNONOOMLocker", True))
        ' The screen files take the class name without its first three characters. For example,
        ' "BL_LckTypeEnt" becomes "LckTypeEnt.xsd" and "LckTypeEnt.caption.xml" under
        ' Data/Screens.
        Dim strScreen As String = Path.Combine(AppContext.BaseDirectory, "Data", "Screens", args(0).Substring(3))
        objOM.ScrXmlSchema = File.ReadAllText(strScreen & ".xsd")
        objOM.ScrXmlCaption = File.ReadAllText(strScreen & ".caption.xml")
        Dim i As Integer = 1
        If args(i) = "--parent" Then
            objOM.ParentMnuId = args(i + 1)
            objOM.ParentXML = File.ReadAllText(args(i + 2))
            i += 3
        End If
        ' Each step takes two arguments, so a last argument with no partner is never run.
        While i + 1 < args.Length
            Dim arrSpec() As String = args(i).Split(":"c)
            Dim strXml As String = File.ReadAllText(args(i + 1))
            Dim arrArgs() As Object
            Select Case arrSpec(0)
                Case "FnRtnListItem" : arrArgs = {arrSpec(1), strXml}
                Case "FnCallFrmUIEvent" : arrArgs = {strXml, arrSpec(1), arrSpec(2)}
                Case "FnGenerateLOprID", "FnSetLOprID" : arrArgs = {arrSpec(1), arrSpec(2)}
                Case "FnTaskGroup"
                    Dim dsTask As New DataSet
                    Call New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage().FuncGetXMLString(strXml, Nothing, dsTask, "", objOM.ScrXmlSchema)
                    ' CChar keeps only the first character of each later spec part. For example,
                    ' "FnTaskGroup:X:AB:C" passes {dsTask, "X", "A"c, "C"c}.
                    arrArgs = {dsTask, arrSpec(1)}.Concat(arrSpec.Skip(2).Select(Function(f) CObj(CChar(f)))).ToArray()
                Case Else : arrArgs = {strXml, False}
            End Select
            Dim objRet As Object = CallByName(objOM, arrSpec(0), CallType.Method, arrArgs)
            Console.WriteLine("== " & args(i))
            If TypeOf objRet Is String() Then
                Console.WriteLine("status: " & objRet(0))
                Console.WriteLine(objRet(1))
            Else
                ' When the first argument was a DataSet, its XML is printed after the call instead
                ' of objRet, so any rows the method changed show.
                Console.WriteLine(If(TypeOf arrArgs(0) Is DataSet, CType(arrArgs(0), DataSet).GetXml(), objRet))
            End If
            i += 2
        End While
        Return 0
    End Function
End Module

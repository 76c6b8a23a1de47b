' Stands in for the maker's framework (TTXMLMessage), which can't be had: the request and reply XML
' of a screen (MESSAGE with ENTITY, DETAIL and ERRMSG), captions and message parameters.
Namespace WELNONOFRW.FRW.TTXMLMessage
    Public Class clsXMLMessage
        ''' <summary>
        ''' Coln gets a Collection ("NAME", "INNERTEXT") per entity value; DS is emptied and filled
        ''' from DETAIL, read with the XSD strSchema when one is given; ErrMsg gets the ERRMSG.
        ''' </summary>
        Public Function FuncGetXMLString(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet, ByRef ErrMsg As String, ByVal strSchema As String) As Boolean
            Dim doc As XmlDocument = LoadMessage(strXML, ErrMsg)
            Dim ents As XmlNodeList = doc.SelectNodes("/MESSAGE/ENTITY/*")
            ReDim Coln(ents.Count - 1)
            For i As Integer = 0 To ents.Count - 1
                Coln(i) = New Collection
                Coln(i).Add(ents(i).Name, "NAME")
                Coln(i).Add(ents(i).InnerText, "INNERTEXT")
            Next
            If DS Is Nothing Then DS = New DataSet
            DS.Relations.Clear()
            DS.Tables.Clear()
            If Not String.IsNullOrEmpty(strSchema) Then DS.ReadXmlSchema(New StringReader(strSchema))
            ReadDetail(doc, DS, If(DS.Tables.Count > 0, XmlReadMode.IgnoreSchema, XmlReadMode.InferSchema))
            Return True
        End Function

        ''' <summary>
        ''' dsGlobals gets one table with one row and a column per entity value; DS is reloaded from
        ''' DETAIL, keeping the tables it has.
        ''' </summary>
        Public Function FuncGetXMLString(ByVal strXML As String, ByRef dsGlobals As DataSet, ByRef DS As DataSet, ByRef ErrMsg As String) As Boolean
            Dim doc As XmlDocument = LoadMessage(strXML, ErrMsg)
            dsGlobals = New DataSet
            Dim dt As DataTable = dsGlobals.Tables.Add("ENTITY")
            Dim row As DataRow = dt.NewRow()
            For Each nd As XmlNode In doc.SelectNodes("/MESSAGE/ENTITY/*")
                If Not dt.Columns.Contains(nd.Name) Then dt.Columns.Add(nd.Name, GetType(String))
                row(nd.Name) = nd.InnerText
            Next
            dt.Rows.Add(row)
            If DS Is Nothing Then DS = New DataSet
            DS.Clear()
            ReadDetail(doc, DS, XmlReadMode.InferSchema)
            Return True
        End Function

        ''' <summary>The reply: ENTITY from Coln, DETAIL from DS's tables, then ErrMsg.</summary>
        Public Function FuncSetXMLString(ByVal Coln() As Collection, ByVal DS As DataSet, ByVal ErrMsg As String) As String
            Dim sb As New Text.StringBuilder("<MESSAGE><ENTITY>")
            If Coln IsNot Nothing Then
                For Each itm As Collection In Coln
                    Dim el As New XElement(CStr(itm("NAME")), CStr(itm("INNERTEXT")))
                    sb.Append(el.ToString(SaveOptions.DisableFormatting))
                Next
            End If
            sb.Append("</ENTITY>")
            sb.Append(WELNONOFRW.FRW.TTDeveloper.StrManip.WriteDS(If(DS, New DataSet), "DETAIL", False))
            sb.Append(If(String.IsNullOrEmpty(ErrMsg), "<ERRMSG></ERRMSG>", ErrMsg))
            sb.Append("</MESSAGE>")
            Return sb.ToString()
        End Function

        ''' <summary>ErrMsg with one MSG more.</summary>
        Public Function FuncAppendMessage(ByVal ErrMsg As String, ByVal strCode As String, ByVal strType As String, ByVal strText As String, ByVal strCtrl As String) As String
            Dim el As XElement = XElement.Parse(If(String.IsNullOrEmpty(ErrMsg), "<ERRMSG></ERRMSG>", ErrMsg))
            el.Add(New XElement("MSG", New XAttribute("CODE", If(strCode, "")), New XAttribute("TYPE", If(strType, "")), New XAttribute("CTRL", If(strCtrl, "")), If(strText, "")))
            Return el.ToString(SaveOptions.DisableFormatting)
        End Function

        ''' <summary>The caption of a field from the screen's caption XML, or the field's name when it has none.</summary>
        Public Shared Function FnReadCaption(ByVal strCaptionXML As String, ByVal strTable As String, ByVal strField As String) As String
            If String.IsNullOrEmpty(strCaptionXML) Then Return strField
            Dim el As XElement = XElement.Parse(strCaptionXML).Element(strTable)?.Element(strField)
            Return If(el Is Nothing, strField, el.Value)
        End Function

        ''' <summary>The "|"-separated parameters put into the message's placeholders {0}, {1} ... in order.</summary>
        Public Shared Function FnAssgnMsgParam(ByVal strParams As String, ByVal strMsg As String) As String
            Dim arrParam() As String = Split(strParams, "|")
            For i As Integer = 0 To arrParam.Length - 1
                strMsg = Replace(strMsg, "{" & i & "}", arrParam(i))
            Next
            Return strMsg
        End Function

        Private Function LoadMessage(ByVal strXML As String, ByRef ErrMsg As String) As XmlDocument
            Dim doc As New XmlDocument
            doc.LoadXml(strXML)
            Dim nd As XmlNode = doc.SelectSingleNode("/MESSAGE/ERRMSG")
            ErrMsg = If(nd Is Nothing, "<ERRMSG></ERRMSG>", nd.OuterXml)
            Return doc
        End Function

        Private Sub ReadDetail(ByVal doc As XmlDocument, ByVal DS As DataSet, ByVal Mode As XmlReadMode)
            Dim nd As XmlNode = doc.SelectSingleNode("/MESSAGE/DETAIL")
            If nd IsNot Nothing AndAlso nd.HasChildNodes Then DS.ReadXml(New XmlNodeReader(nd), Mode)
            WELNONOFRW.FRW.TTDeveloper.StrManip.FillEmpty(DS)
        End Sub
    End Class
End Namespace

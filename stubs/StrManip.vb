' Stands in for the maker's framework (TTDeveloper), which can't be had: DataSets to and from XML,
' and the product's message texts.
Namespace WELNONOFRW.FRW.TTDeveloper
    Public Class StrManip
        ''' <summary>A DataSet from XML, read with the XSD strSchema when one is given; no tables for empty XML.</summary>
        Public Function FnXMLToDS(ByVal strXML As String, ByVal strSchema As String) As DataSet
            Dim ds As New DataSet
            If String.IsNullOrEmpty(strXML) Then Return ds
            If Not String.IsNullOrEmpty(strSchema) Then ds.ReadXmlSchema(New StringReader(strSchema))
            ds.ReadXml(New StringReader(strXML), If(ds.Tables.Count > 0, XmlReadMode.IgnoreSchema, XmlReadMode.InferSchema))
            FillEmpty(ds)
            Return ds
        End Function

        Public Function FnDSToXML(ByVal ds As DataSet) As String
            Return WriteDS(ds, ds.DataSetName, False)
        End Function

        Public Function FnXMLInEltFrmt(ByVal ds As DataSet) As String
            Return WriteDS(ds, ds.DataSetName, False)
        End Function

        Public Function FnXMLInAttrFrmt(ByVal ds As DataSet) As String
            Return WriteDS(ds, ds.DataSetName, True)
        End Function

        ''' <summary>The text of a message code in the language, else in en-US, from the product's Data/Messages.xml.</summary>
        Public Function FNReadResource(ByVal strCode As String, ByVal strLang As String, ByVal strType As String) As String
            Dim doc As New XmlDocument
            doc.Load(Path.Combine(AppContext.BaseDirectory, "Data", "Messages.xml"))
            For Each strTry As String In {strLang, "en-US"}
                For Each nd As XmlElement In doc.DocumentElement.SelectNodes(strType)
                    If nd.GetAttribute("CODE") = strCode AndAlso nd.GetAttribute("LANG") = strTry Then Return nd.InnerText
                Next
            Next
            Return ""
        End Function

        ''' <summary>Every table's rows under strRoot, each column as an element or an attribute; NULL as empty.</summary>
        Friend Shared Function WriteDS(ByVal ds As DataSet, ByVal strRoot As String, ByVal blnAttr As Boolean) As String
            Dim sb As New Text.StringBuilder
            Using wr As XmlWriter = XmlWriter.Create(sb, New XmlWriterSettings With {.OmitXmlDeclaration = True, .ConformanceLevel = ConformanceLevel.Fragment})
                wr.WriteStartElement(strRoot)
                For Each dt As DataTable In ds.Tables
                    For Each row As DataRow In dt.Rows
                        If row.RowState = DataRowState.Deleted Then Continue For
                        wr.WriteStartElement(dt.TableName)
                        For Each col As DataColumn In dt.Columns
                            Dim strVal As String = If(row.IsNull(col), "", Convert.ToString(row(col), Globalization.CultureInfo.InvariantCulture))
                            If blnAttr Then wr.WriteAttributeString(col.ColumnName, strVal) Else wr.WriteElementString(col.ColumnName, strVal)
                        Next
                        wr.WriteEndElement()
                    Next
                Next
                wr.WriteEndElement()
            End Using
            Return sb.ToString()
        End Function

        ''' <summary>Sets every NULL text value to "", so that a value left out reads as "".</summary>
        Friend Shared Sub FillEmpty(ByVal ds As DataSet)
            For Each dt As DataTable In ds.Tables
                For Each row As DataRow In dt.Rows
                    For Each col As DataColumn In dt.Columns
                        If col.DataType Is GetType(String) AndAlso row.IsNull(col) AndAlso Not col.ReadOnly Then row(col) = ""
                    Next
                Next
            Next
        End Sub
    End Class
End Namespace

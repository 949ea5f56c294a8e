Imports System.IO

Namespace HelpersObnorelPublic

    Public Class Common

        ''' <summary>Equal regardless of case; Nothing counts as empty.</summary>
        Public Shared Function StringsEqual(a As String, b As String) As Boolean
            ' Ordinal comparison ignores the server's culture, so matches don't shift with
            ' regional settings; If turns Nothing into an empty string before comparing.
            Return String.Equals(If(a, ""), If(b, ""), StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>Each item between prefix and suffix, joined by the delimiter.</summary>
        Public Shared Function ArrayToString(ar As ArrayList, delimiter As String, Optional prefix As String = "", Optional suffix As String = "") As String
            ' Convert.ToString makes Nothing empty, and an empty list gives an empty string. SQL2
            ' joins WHERE conditions here: {"a=1", "b=2"} with " AND " gives "a=1 AND b=2".
            Return String.Join(delimiter, ar.Cast(Of Object).Select(Function(x) prefix & Convert.ToString(x) & suffix))
        End Function

        Public Shared Function NewGUID(length As Integer) As String
            ' The N format is 32 hex digits with no hyphens, so length runs from 0 to 32; a larger
            ' length throws ArgumentOutOfRangeException.
            Return Guid.NewGuid.ToString("N").Substring(0, length)
        End Function

        Public Shared Function MySqlDate(d As Date, withTime As Boolean) As String
            ' Invariant culture keeps the separators fixed whatever the server's culture, and HH
            ' gives the 24-hour clock that MySQL date literals use.
            Return d.ToString(If(withTime, "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd"), Globalization.CultureInfo.InvariantCulture)
        End Function

        Public Shared Function MySqlNow() As String
            Return MySqlDate(Now, True)
        End Function

    End Class

    Public Class Data

        ''' <summary>One T per row; columns go to the properties of the same name.</summary>
        Public Shared Function DataTableToList(Of T As New)(dt As DataTable) As List(Of T)
            Dim retval As New List(Of T)
            Dim props = GetType(T).GetProperties().Where(Function(p) p.CanWrite AndAlso dt.Columns.Contains(p.Name)).ToList
            For Each row As DataRow In dt.Rows
                Dim item As New T
                For Each p In props
                    Dim value As Object = row(p.Name)
                    ' A NULL leaves the property at the value the parameterless constructor gave
                    ' it.
                    If IsDBNull(value) Then Continue For
                    If p.PropertyType.IsEnum Then
                        ' Enum properties come from integer columns: a stored 2 becomes the value
                        ' 2 of that enum, even when no member has that value.
                        value = [Enum].ToObject(p.PropertyType, CInt(value))
                    ElseIf Not p.PropertyType.IsInstanceOfType(value) Then
                        ' Other mismatches go through ChangeType, such as a BIGINT read as Long
                        ' into an Integer property; a value too large throws OverflowException.
                        value = Convert.ChangeType(value, p.PropertyType)
                    End If
                    p.SetValue(item, value)
                Next
                retval.Add(item)
            Next
            Return retval
        End Function

        ''' <summary>
        ''' Failures come back through ex with Nothing as the result instead of being thrown; ex is
        ''' only set on failure, so callers clear it first to tell the two apart. The XML's root
        ''' element must be named elementName.
        ''' </summary>
        Public Shared Function XMLtoGeneric(Of T)(xml As String, elementName As String, ByRef ex As Exception) As T
            Try
                Dim serializer As New System.Xml.Serialization.XmlSerializer(GetType(T), New System.Xml.Serialization.XmlRootAttribute(elementName))
                Using reader As New StringReader(xml)
                    Return CType(serializer.Deserialize(reader), T)
                End Using
            Catch e As Exception
                ex = e
                Return Nothing
            End Try
        End Function

        ''' <summary>A DataSet from its XML file format, schema included; no bytes give an empty one.</summary>
        Public Shared Function DeserializeDataset(content As Byte(), withSchema As Boolean, key As String) As DataSet
            Dim ds As New DataSet
            If content Is Nothing OrElse content.Length = 0 Then Return ds
            ' ReadSchema takes column types from an inline schema; Auto infers the layout when the
            ' XML has none.
            ds.ReadXml(New MemoryStream(content), If(withSchema, XmlReadMode.ReadSchema, XmlReadMode.Auto))
            Return ds
        End Function

    End Class

    Public Class InOut

        Public Shared Function ReadTextData(filePath As String, ByRef ex As Exception) As String
            Try
                ' On failure the result is "" and ex is set; an empty file also gives "", so only
                ' ex tells them apart.
                Return File.ReadAllText(filePath)
            Catch e As Exception
                ex = e
                Return ""
            End Try
        End Function

        Public Shared Function FileToByteArray(ByRef err As String, filePath As String) As Byte()
            Try
                Return File.ReadAllBytes(filePath)
            Catch e As Exception
                err = e.Message
                ' An empty array on failure, which DeserializeDataset turns into an empty DataSet.
                Return New Byte() {}
            End Try
        End Function

    End Class

    Public Class Converts

        ''' <summary>Columns value and name, one row per member, in value order.</summary>
        Public Shared Function EnumToDataTable(enumType As Type, byValue As Boolean) As DataTable
            Dim dt As New DataTable
            dt.Columns.Add("value", GetType(Integer))
            dt.Columns.Add("name", GetType(String))
            ' GetValues returns members in value order, and CInt assumes the values fit an
            ' Integer. For MessageTypes the rows run from (0, Information) to (4,
            ' UpdateAvailable).
            For Each v In [Enum].GetValues(enumType)
                dt.Rows.Add(CInt(v), [Enum].GetName(enumType, v))
            Next
            Return dt
        End Function

    End Class

    Public Class Scripts

        ''' <summary>Adds the script to the current page's head, once per key.</summary>
        Public Shared Sub RegisterBlockHeader(script As String, key As String)
            ' The cast throws when the current handler isn't a Page, and Header is Nothing unless
            ' the page has a server-side head.
            Dim page As Page = CType(HttpContext.Current.Handler, Page)
            ' Items lives for one request, so the next request adds the script again; the prefix
            ' keeps these keys apart from other Items entries.
            If HttpContext.Current.Items.Contains("script:" & key) Then Exit Sub
            HttpContext.Current.Items("script:" & key) = True
            page.Header.Controls.Add(New LiteralControl("<script type=""text/javascript"">" & script & "</script>"))
        End Sub

    End Class

    Public Class HTTP

        Public Enum ResponseType
            Download
        End Enum

        ''' <summary>Sends the bytes as an attachment named fileName.</summary>
        Public Shared Sub ResponseBYTE(data As Byte(), fileName As String, type As ResponseType, contentType As String, cache As Boolean, endResponse As Boolean)
            Dim response As HttpResponse = HttpContext.Current.Response
            ' Clear drops output written before, so the file is the whole body; a Nothing
            ' contentType falls back to the type mapped from the file name's extension.
            response.Clear()
            response.ContentType = If(contentType, MimeMapping.GetMimeMapping(fileName))
            response.AddHeader("Content-Disposition", String.Format("attachment; filename=""{0}""", fileName))
            If Not cache Then response.Cache.SetCacheability(HttpCacheability.NoCache)
            response.BinaryWrite(data)
            ' Flush only sends what is buffered; the request keeps running after this call.
            If endResponse Then response.Flush()
        End Sub

    End Class

    Public Class json

        Public Shared Sub ResponseJSonObject(obj As Object)
            Dim response As HttpResponse = HttpContext.Current.Response
            response.ContentType = "application/json"
            response.Write(New Script.Serialization.JavaScriptSerializer().Serialize(obj))
        End Sub

    End Class

    Public Class HTML

        ''' <summary>A cell in a new row or in the last one; a numeric colspan spans that many columns.</summary>
        Public Shared Sub AddTD(tbl As Table, newRow As Boolean, text As String, cssClass As String, colspan As String)
            If tbl.Rows.Count = 0 Or newRow Then tbl.Rows.Add(New TableRow)
            Dim td As New TableCell With {.Text = text, .CssClass = cssClass}
            ' Text that isn't numeric leaves the default span; a value like "2.5" passes IsNumeric
            ' and CInt rounds it to 2.
            If IsNumeric(colspan) Then td.ColumnSpan = CInt(colspan)
            tbl.Rows(tbl.Rows.Count - 1).Cells.Add(td)
        End Sub

        Public Shared Sub RemoveCssClass(ctrl As WebControl, cssClass As String)
            ' Drops every copy of the class and the empty pieces that doubled spaces leave:
            ' removing "a" from "a  b a" leaves "b". The match is case-sensitive.
            ctrl.CssClass = String.Join(" ", ctrl.CssClass.Split(" "c).Where(Function(c) c <> "" AndAlso c <> cssClass))
        End Sub

        Public Shared Function RenderControl(ctrl As Control) As String
            Using sw As New StringWriter, writer As New HtmlTextWriter(sw)
                ctrl.RenderControl(writer)
                Return sw.ToString
            End Using
        End Function

    End Class

    Public Enum pageRightsEnum
        licensing_diagramUsers_show
        licensing_diagramUsers_edit
    End Enum

    Public Enum UserRights
        licensing_boxes_view
        licensing_boxes_edit
    End Enum

    Public Class PageRights

        ''' <summary>The agent holds the right when its name is among the agent's rights.</summary>
        Public Shared Function HasRight(agent As SessionAgent, right As [Enum]) As Boolean
            ' List.Contains compares case-sensitively, so a stored right matches only when spelled
            ' exactly like the enum member's name, such as "licensing_boxes_view".
            Return agent.Rights.Contains(right.ToString)
        End Function

        ''' <summary>Without the right to show the page, the response is the message alone.</summary>
        Public Shared Sub HasPageRights(agent As SessionAgent, rightShow As Boolean, rightEdit As Boolean, message As String, redirectUrl As String)
            If rightShow Then Exit Sub
            Dim response As HttpResponse = HttpContext.Current.Response
            response.Clear()
            response.Write(message)
            ' Response.End stops the request by throwing ThreadAbortException, so no code after
            ' this call runs.
            response.End()
        End Sub

    End Class

End Namespace

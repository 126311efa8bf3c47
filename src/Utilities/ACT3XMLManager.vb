Imports System.Xml
Imports System.Xml.Linq
Imports System.Linq
Imports System.IO
Imports System.Text

Namespace Utilities
''' <summary>
''' Shared helpers that build, read and change small XML files with LINQ to XML. Lookups find an
''' element by name anywhere in the document with SingleOrDefault, which throws when more than one
''' element has that name.
''' </summary>
Public Class ACT3XMLManager


    ''' <summary>
    ''' Writes a document whose only element is named strNode and holds strNodeValue as text,
    ''' creating or overwriting the file. It returns True or throws.
    ''' </summary>
    Public Shared Function CreateXMLFile(ByVal xmlFilePath As String, ByVal strNode As String, ByVal strNodeValue As String) As Boolean

        Try
            Dim doc As New XDocument()
            Dim nodeVal As New XElement(strNode)
            nodeVal.Add(strNodeValue)
            doc.Add(nodeVal)
            doc.Save(xmlFilePath)
            Return True

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Writes a ContextManager root with a ConnectionString child followed by a Backend child, each
    ''' holding the given text, and overwrites any existing file.
    ''' </summary>
    Public Shared Function CreateXMLBackendFile(ByVal xmlFilePath As String, ByVal strConnectionString As String, ByVal strBackend As String) As Boolean

        Try

            Dim doc As New XDocument()

            Dim connStringVal As New XElement("ConnectionString")
            Dim backendVal As New XElement("Backend")
            Dim contManVal As New XElement("ContextManager")

            connStringVal.Add(strConnectionString)
            backendVal.Add(strBackend)

            contManVal.Add(connStringVal)
            contManVal.Add(backendVal)

            doc.Add(contManVal)
            doc.Save(xmlFilePath)
            Return True

        Catch ex As Exception
            Throw ex
        End Try

    End Function


    ''' <summary>
    ''' Builds the same ContextManager document as CreateXMLBackendFile but returns it as a string
    ''' instead of saving it.
    ''' </summary>
    Public Shared Function CreateXMLBackendFileContent(ByVal strConnectionString As String, ByVal strBackend As String) As String

        ' Assigning to the function name sets the result to Nothing until the XML text is read.
        CreateXMLBackendFileContent = Nothing

        Try

            Dim doc As New XDocument()

            Dim connStringVal As New XElement("ConnectionString")
            Dim backendVal As New XElement("Backend")
            Dim contManVal As New XElement("ContextManager")

            connStringVal.Add(strConnectionString)
            backendVal.Add(strBackend)

            contManVal.Add(connStringVal)
            contManVal.Add(backendVal)

            doc.Add(contManVal)

            ' UTF8Encoding(False) writes no byte order mark, so the decoded string does not start
            ' with one.
            Using ms As New MemoryStream(), writer As New StreamWriter(ms, New UTF8Encoding(False))
                doc.Save(writer)
                ms.Position = 0
                CreateXMLBackendFileContent = Encoding.UTF8.GetString(ms.ToArray())
            End Using

        Catch ex As Exception
            Throw
        End Try

    End Function


    ''' <summary>
    ''' Returns False when the file is missing or no element has the name. Otherwise it appends
    ''' child as text to the single matching element and saves. Example: an element holding a, with
    ''' child b, ends up holding ab.
    ''' </summary>
    Public Shared Function AddValueInNode(ByVal xmlpath As String, ByVal node As String, ByVal child As String) As Boolean

        If File.Exists(xmlpath) Then
            Dim xmldoc As New XDocument()

            Try

                xmldoc = XDocument.Load(xmlpath)

                Dim xmlnode As IEnumerable(Of XElement) = xmldoc.Descendants(node)

                Dim xmlelement As XElement = xmlnode.SingleOrDefault()

                If xmlelement Is Nothing Then Return False
                xmlelement.Add(child)

                xmldoc.Save(xmlpath)
                Return True

            Catch ex As Exception
                Throw ex
            End Try
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Returns the element's text trimmed, or String.Empty if the element is missing or empty. A
    ''' value of only spaces trims to String.Empty as well.
    ''' </summary>
    Public Shared Function GetElementValue(ByVal xmlPath As String,
                                            ByVal _Node As String) As String

        Dim xmldoc As New XDocument()


        Try

            xmldoc = XDocument.Load(xmlPath)
            Dim xmlnode As IEnumerable(Of XElement) = xmldoc.Descendants(_Node)

            Dim xmlelement As XElement = xmlnode.SingleOrDefault()

            If (Not xmlelement Is Nothing) AndAlso (Not String.IsNullOrEmpty(xmlelement.Value)) Then
                Return xmlelement.Value.Trim()
            Else
                Return String.Empty
            End If

        Catch ex As Exception
            ' The new exception carries only the message text, not the original exception type or
            ' stack trace.
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Setting Value replaces all of the element's child nodes with the new text. The file is then
    ''' saved and the changed element returned. If there is no match, it returns Nothing and does
    ''' not write the file.
    ''' </summary>
    Public Shared Function UpdateNodeValue(ByVal contextmanagerxmlPath As String,
                                           ByVal nodeName As String,
                                           ByVal newValue As String) As XElement
        Dim myElement As XElement = Nothing

        Try

            Dim xmlDoc As XDocument = XDocument.Load(contextmanagerxmlPath)

            Dim xmlNodes As IEnumerable(Of XElement) = xmlDoc.Descendants(nodeName)

            Dim xmlNode As XElement = xmlNodes.SingleOrDefault()

            If xmlNode Is Nothing Then Return Nothing
            xmlNode.Value = newValue

            xmlDoc.Save(contextmanagerxmlPath)

            myElement = xmlNode

        Catch ex As Exception
            Throw ex
        End Try

        Return myElement

    End Function

End Class



End Namespace

Option Compare Text

Imports System.Xml
Imports elteTra

''' <summary>
''' Wraps one XmlDocument and answers lookups by tag name. Every method catches its own exceptions
''' and reports them through showError instead of rethrowing, so on failure callers get Nothing, or
''' an empty string from getOuterXML.
''' </summary>
Public Class ClassXMLReader


    ''' <summary>
    ''' Filled with the document's serialized form once loading succeeds.
    ''' </summary>
    Private actXMLString As String
    Private actXMLDoc As XmlDocument

    Public Sub New(ByVal text As String)
        Try
            actXMLDoc = New XmlDocument
            ' With no resolver, external DTDs and entities referenced by the document are not
            ' fetched while loading.
            actXMLDoc.XmlResolver = Nothing

            ' Only a string whose very first character is "<" is parsed as markup; anything else,
            ' including "  <root/>" with leading blanks, is handed to Load as a path or URI.
            If text.StartsWith("<") Then
                'XML-String
                actXMLDoc.LoadXml(text)
            Else
                'Dateipfad
                actXMLDoc.Load(text)
            End If

            actXMLString = actXMLDoc.OuterXml

        Catch ex As Exception
            ' The constructor does not rethrow, so the caller receives an instance even when
            ' loading failed.
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Despite its name, this matches by element tag name across the whole document, in document
    ''' order.
    ''' </summary>
    Public Function getElementsByName(ByVal name As String) As XmlNodeList

        Dim ergListe As XmlNodeList = Nothing

        Try
            ergListe = actXMLDoc.GetElementsByTagName(name)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return ergListe
    End Function

    Public Function getNode(ByVal nodeName As String, ByVal parent As String) As XmlNode

        Dim ergNode As XmlNode = Nothing
        Try

            Dim liste = actXMLDoc.GetElementsByTagName(nodeName)

            ' An empty parent only succeeds when the tag occurs exactly once. With two <Name>
            ' elements and parent "", the loop below skips every node because parent is empty, and
            ' Nothing is returned.
            If parent = "" And liste.Count = 1 Then
                ergNode = liste(0)
            Else
                For i = 0 To liste.Count - 1
                    Dim node = liste(i)
                    If parent <> "" Then
                        ' GetElementsByTagName is case-sensitive, but this parent-name comparison
                        ' is case-insensitive under Option Compare Text. The first match in
                        ' document order wins.
                        If node.ParentNode.Name = parent Then
                            ergNode = node
                            Exit For
                        End If
                    End If

                Next
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return ergNode

    End Function

    ''' <summary>
    ''' Returns the first element in document order that carries an attribute matching both the name
    ''' and the value. Both comparisons are case-insensitive under Option Compare Text.
    ''' GetElementsByTagName yields only elements, so the XmlElement loop variable always fits.
    ''' </summary>
    Public Function getNodeByAttribute(nodeName As String, attributeName As String, attributeValue As String) As XmlElement

        Dim ergNode As XmlElement = Nothing

        Try
            Dim liste = actXMLDoc.GetElementsByTagName(nodeName)

            For Each node As XmlElement In liste
                If node.HasAttributes Then
                    For Each att As XmlAttribute In node.Attributes
                        If att.Name = attributeName And att.Value = attributeValue Then
                            ergNode = node
                            Return ergNode
                        End If
                    Next
                End If
            Next
        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return ergNode
    End Function

    ''' <summary>
    ''' InnerText joins the text of all descendants. For example,
    ''' &lt;a&gt;x&lt;b&gt;y&lt;/b&gt;&lt;/a&gt; gives "xy". The result is Nothing when getNode
    ''' finds no node.
    ''' </summary>
    Public Function getNodeValue(ByVal nodeName As String, ByVal parent As String) As Object

        Dim ergValue As Object = Nothing

        Try

            Dim node = getNode(nodeName, parent)
            If node Is Nothing Then Exit Function

            ergValue = node.InnerText

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return ergValue

    End Function

    ''' <summary>
    ''' The attribute name comes first here, before the node and parent used by getNode. The
    ''' XmlAttributeCollection indexer matches the name case-sensitively.
    ''' </summary>
    Public Function getAttributeValue(attributeName As String, nodeName As String, parent As String) As Object
        Dim ergValue As Object = Nothing
        Try

            Dim node As XmlNode = getNode(nodeName, parent)

            If node Is Nothing Then Exit Function
            ' An element without attributes, a missing node and a missing attribute all return
            ' Nothing.
            If node.Attributes.Count = 0 Then Exit Function

            Dim attribute As XmlAttribute = node.Attributes(attributeName)
            If attribute Is Nothing Then Exit Function

            ergValue = attribute.Value


        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return ergValue
    End Function

    ''' <summary>
    ''' Unlike the sibling lookups, a miss or an error here yields "" rather than Nothing.
    ''' </summary>
    Public Function getOuterXML(nodeName As String, parent As String) As String
        Dim xml As String = ""
        Try
            Dim node = getNode(nodeName, parent)
            If node Is Nothing Then Return xml

            xml = node.OuterXml

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return xml
    End Function


    ''' <summary>
    ''' ChildNodes includes text, comment and whitespace nodes, not only child elements. The result
    ''' is Nothing when the node is not found.
    ''' </summary>
    Public Function getChildNodes(nodeName As String, parent As String) As XmlNodeList

        getChildNodes = Nothing

        Try
            Dim node = getNode(nodeName, parent)
            If node Is Nothing Then Exit Function

            getChildNodes = node.ChildNodes

        Catch ex As Exception
            showError(ex, 0, "")
        End Try


    End Function


End Class

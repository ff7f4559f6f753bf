' XML helpers built on System.Xml: adding an attribute to a node, reading an attribute value with
' "" as the fallback, and building an XmlNamespaceManager for XPath queries. getNamespaceManager
' starts at the document element and lets addNamespaces walk all element descendants, registering
' every xmlns declaration it meets. Errors are reported through showError rather than thrown.
Imports System.Xml

Imports elteTra.ModulMeldung

Public Module ModulXML

    ''' <summary>
    ''' The attribute is created through the node's OwnerDocument because an XmlAttribute must
    ''' belong to the same document. Per XmlAttributeCollection.Append, an existing attribute of the
    ''' same name is replaced.
    ''' </summary>
    Public Sub xmlAttributEinfügen(ByVal xmlKnoten As XmlNode, ByVal attributName As String, ByVal attributWert As String)
        Try
            Dim xmlAttribut As XmlAttribute
            xmlAttribut = xmlKnoten.OwnerDocument.CreateAttribute(attributName)
            xmlAttribut.Value = attributWert
            xmlKnoten.Attributes.Append(xmlAttribut)
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns "" when the attribute is absent. A node without an attribute collection ends in an
    ''' exception that is reported and also yields "".
    ''' </summary>
    Public Function getXMLAttributWert(ByVal xmlKnoten As XmlNode, ByVal attributName As String) As String
        Dim attributWert As String = ""
        Try
            Dim attribut As XmlAttribute : attribut = xmlKnoten.Attributes(attributName)
            If attribut Is Nothing Then Exit Try

            attributWert = attribut.Value
        Catch ex As Exception
            showError(ex)
        End Try
        Return attributWert
    End Function

    Public Function getNamespaceManager(ByVal xmlDoc As XmlDocument) As XmlNamespaceManager
        Dim namespaceManager As XmlNamespaceManager = Nothing
        Try
            namespaceManager = New XmlNamespaceManager(xmlDoc.NameTable)
            addNamespaces(xmlDoc.DocumentElement, namespaceManager)
        Catch ex As Exception
            showError(ex)
        End Try
        Return namespaceManager
    End Function

    ''' <summary>
    ''' Recurses through element children, so declarations anywhere in the tree reach the same
    ''' manager.
    ''' </summary>
    Private Sub addNamespaces(ByVal knoten As XmlNode, ByVal namespaceManager As XmlNamespaceManager)
        Try
            ' Non-element nodes have no attribute collection.
            If knoten.Attributes IsNot Nothing Then
                For Each attribut As XmlAttribute In knoten.Attributes
                    If attribut.Name.ContainsCI("xmlns") Then
                        ' The default declaration "xmlns" is registered under the empty prefix,
                        ' and "xmlns:a" is registered under "a".
                        namespaceManager.AddNamespace(If(attribut.Name = "xmlns", "", attribut.LocalName), attribut.Value)
                    End If
                Next
            End If
            For Each subKnoten As XmlNode In knoten.ChildNodes
                If subKnoten.NodeType = XmlNodeType.Element Then addNamespaces(subKnoten, namespaceManager)
            Next
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

End Module

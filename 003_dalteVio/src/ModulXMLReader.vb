Imports System.Xml
Imports elteTra

Public Module ModulXMLReader


    ''' <summary>
    ''' Returns the first child element named childName, or Nothing if there is none or node is
    ''' Nothing.
    ''' </summary>
    Public Function getChildNode(node As XmlNode, childName As String) As XmlNode
        getChildNode = Nothing
        Try
            getChildNode = node.Item(childName)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

End Module

Imports System.Text
Imports System.Xml
Imports System.Runtime.InteropServices
Partial Public Class RalraDor
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Base64 of the ASCII bytes only. Non-ASCII characters become '?' before encoding, so decoding
    ''' does not always give back the original text.
    ''' </summary>
    Public Function Encrypt(ByVal PlainText As String)
        Dim oEncoding As New System.Text.ASCIIEncoding()
        Dim bArrayPlainText As Byte() = oEncoding.GetBytes(PlainText)
        Return Convert.ToBase64String(bArrayPlainText, 0, bArrayPlainText.Length)
    End Function

    ''' <summary>
    ''' MachinesXMLpath must already be set, or Load fails. Returns True if the node was found and
    ''' changed, False otherwise.
    ''' </summary>
    Public Function UpdateXMLNode(ByVal NodePath As String, ByVal InnerTextString As String)
        Dim XMLdocument As New XmlDocument
        XMLdocument.Load(MachinesXMLpath)
        Dim myNodeWeWant As XmlNode = XMLdocument.SelectSingleNode(NodePath)
        If myNodeWeWant IsNot Nothing Then
            myNodeWeWant.InnerText = InnerTextString
            XMLdocument.Save(MachinesXMLpath)
            Return True
        Else
            'node does not exist in XML
            XMLdocument.Save(MachinesXMLpath)
            Return False 'could not modify node as it does not exist
        End If
    End Function

    'checks if a node exists in an XML file at a specific point in the XML hierarchy, and if it does not, it appends it to a specific part of that file  

    Public Function CheckAndAppendXML(ByVal XMLFileName As String, ByVal NodePath As String, ByVal NodeToCheck As String, ByVal FragmentString As String)
        ' Empty FragmentString means check-and-delete mode. Returns "deleted", "nonode",
        ' "created", or the existing node's InnerText.
        Dim XMLdocument As New XmlDocument
        XMLdocument.Load(XMLFileName)
        'the node to check is appended to the parent node path to find a match
        Dim myNodeWeWant As XmlNode = XMLdocument.SelectSingleNode(NodePath & NodeToCheck)
        If myNodeWeWant IsNot Nothing Then
            'node exists in XML
            If FragmentString = "" Then
                'if we are checking but not adding, then we want to return that the node existed, and we want to remove it from the xml file
                'delete node if it exists
                myNodeWeWant.ParentNode.RemoveChild(myNodeWeWant)
                XMLdocument.Save(XMLFileName)
                Return "deleted"
            Else
                'if a fragment was passed and the node already exists, return its content
                Return myNodeWeWant.InnerText
            End If

        Else
            'node does not exist in XML
            If FragmentString = "" Then
                'if we are checking but not adding, return that there was no node
                Return "nonode"
            End If
            'create fragment holder to place FragmentString fragment to be added to the main XML file
            Dim myFragment As XmlDocumentFragment = XMLdocument.CreateDocumentFragment
            'place fragment string into fragment
            myFragment.InnerXml = FragmentString 'create new fragment node with content replicating sections/options
            ' NodePath itself must match an existing node, or AppendChild is called on Nothing.
            myNodeWeWant = XMLdocument.SelectSingleNode(NodePath)
            myNodeWeWant.AppendChild(myFragment)
            XMLdocument.Save(XMLFileName)
            'return that the node was created from scratch
            Return "created"

        End If
    End Function
End Class

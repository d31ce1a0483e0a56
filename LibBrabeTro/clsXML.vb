Imports System.Xml

''' <summary>
''' Helpers for the language and settings XML and for showing it in a TreeView.
''' </summary>
Public Class clsXML

    ''' <summary>
    ''' Makes an element name from any text: characters a name cannot hold are dropped, and a
    ''' name that would start with a character not allowed there gets a leading "_". Text without
    ''' a letter or digit gives "".
    ''' </summary>
    Public Shared Function CreateXMLKey(ByVal s As String) As String
        If String.IsNullOrEmpty(s) Then Return ""
        Dim sb As New System.Text.StringBuilder
        Dim blnUsable As Boolean
        For Each c As Char In s
            If XmlConvert.IsNCNameChar(c) Then sb.Append(c)
            If Char.IsLetterOrDigit(c) Then blnUsable = True
        Next
        If Not blnUsable Then Return ""
        If Not XmlConvert.IsStartNCNameChar(sb(0)) Then sb.Insert(0, "_")
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Adds one TreeNode per child of node below tn, recursively. Tag holds the XmlNode, Text its
    ''' name (the value for a text node) and ImageIndex the depth.
    ''' </summary>
    Public Shared Sub ReadXMLChildren(ByVal node As XmlNode, ByVal tn As TreeNode, ByVal level As Integer)
        For Each n As XmlNode In node.ChildNodes
            Dim child As TreeNode = tn.Nodes.Add(n.Name, If(n.NodeType = XmlNodeType.Text, n.Value, n.Name))
            child.ImageIndex = level + 1
            child.SelectedImageIndex = level + 1
            child.Tag = n
            If n.HasChildNodes Then ReadXMLChildren(n, child, level + 1)
        Next
    End Sub

    ''' <summary>
    ''' An element cannot be renamed in place: a new element named from newName takes over the
    ''' attributes and children and replaces node. tn then shows newName and holds the new element.
    ''' </summary>
    Public Shared Function RenameXMLNode(ByVal node As XmlNode, ByVal newName As String, ByVal tn As TreeNode) As XmlNode
        Dim sName As String = CreateXMLKey(newName)
        If sName = "" Then Throw New ApplicationException("Invalid name: " & newName)
        Dim newNode As XmlElement = node.OwnerDocument.CreateElement(sName)
        For Each a As XmlAttribute In node.Attributes
            newNode.Attributes.Append(CType(a.Clone, XmlAttribute))
        Next
        While node.HasChildNodes
            newNode.AppendChild(node.FirstChild)
        End While
        node.ParentNode.ReplaceChild(newNode, node)
        If tn IsNot Nothing Then
            tn.Name = sName
            tn.Text = newName
            tn.Tag = newNode
        End If
        Return newNode
    End Function
End Class

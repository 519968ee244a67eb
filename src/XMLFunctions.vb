' Reads an update description from an XML file. The file has a root updates element with total and
' official attributes, and file child elements that each hold a name attribute and optional
' server, local, type, path, update and version elements. OpenXMLDoc loads the document into the
' field that every other method reads, so it must succeed first. XMLSNode stores a node list that
' GetNodeVal then walks, and GetUpdates, GetFiles and GetFile refresh that list before use. These
' three log failures as warnings and return Nothing; for GetFile, a failure looks the same as no
' match.
Imports System.Xml
Imports System.IO

Public Class XMLFunctions
    Private xmldoc As XmlDocument
    Private nodelist As XmlNodeList


    Sub New()
    End Sub

    Function OpenXMLDoc(ByVal FileName As String) As Boolean
        Try
            xmldoc = New XmlDocument()
            ' With no resolver, external DTDs and entities referenced by the file are not fetched.
            xmldoc.XmlResolver = Nothing
            xmldoc.Load(FileName)
            Return True
        Catch ex As XmlException
            Logger.WarnOut("[XMLFunctions.OpenXMLDoc -> XmlException]", ex)
            Return False
        Catch ex As Exception
            Logger.WarnOut("[XMLFunctions.OpenXMLDoc -> Exception]", ex)
            Throw ex
        End Try
    End Function

    Public Sub XMLSNode(ByVal NodeName As String)
        ' The path is XPath evaluated from the document node, so "updates" matches only a root
        ' element with that name.
        nodelist = xmldoc.SelectNodes(NodeName)
    End Sub

    Public Function ExistsNode(ByVal TagName As String) As Boolean
        Dim ret As XmlNodeList = xmldoc.GetElementsByTagName(TagName)
        Return (Not ret.Count = 0)
    End Function

    Public Function GetNodeVal(ByVal KeyName As String) As String
        Dim NodeRet As String = ""
        ' Every node overwrites the result. With several matches the last node's attribute wins,
        ' and with none the result is an empty string. A node without the attribute makes
        ' GetNamedItem return Nothing, so reading Value throws.
        For Each node As XmlNode In nodelist
            NodeRet = node.Attributes.GetNamedItem(KeyName).Value
        Next

        Return NodeRet
    End Function

    Public Function GetUpdates() As UpdatesValues
        Try
            XMLSNode("updates")

            Dim NodeRet As New UpdatesValues
            ' Val reads the leading number with a dot decimal and yields 0 for text with no
            ' number; for example, "12" gives 12.
            NodeRet.Total = Val(GetNodeVal("total"))
            NodeRet.Official = GetNodeVal("official")

            Return NodeRet

        Catch ex As Exception
            Logger.WarnOut("[XMLFunctions.GetUpdates -> Exception]", ex)
            Return Nothing
        End Try
    End Function

    Public Function GetFiles() As List(Of FileDetails)
        Try
            Dim NodeRet As New List(Of FileDetails)

            XMLSNode("updates/file")
            For Each FileNode As XmlNode In nodelist

                Dim fileDet As New FileDetails
                ' The name attribute is required. A file element without it throws, and the whole
                ' list is lost to the Nothing return.
                fileDet.File = FileNode.Attributes.GetNamedItem("name").Value
                If Not FileNode.SelectSingleNode("server") Is Nothing Then
                    fileDet.Server = FileNode.SelectSingleNode("server").InnerText
                End If
                If Not FileNode.SelectSingleNode("local") Is Nothing Then
                    fileDet.Local = FileNode.SelectSingleNode("local").InnerText
                End If
                If Not FileNode.SelectSingleNode("type") Is Nothing Then
                    ' Type is an Integer, so the text is converted implicitly. Non-numeric text
                    ' throws, and the call returns Nothing.
                    fileDet.Type = FileNode.SelectSingleNode("type").InnerText
                End If
                If Not FileNode.SelectSingleNode("path") Is Nothing Then
                    fileDet.Path = FileNode.SelectSingleNode("path").InnerText
                End If
                If Not FileNode.SelectSingleNode("update") Is Nothing Then
                    ' The update value is written with a dot decimal, whatever the current culture.
                    fileDet.Update = Single.Parse(FileNode.SelectSingleNode("update").InnerText, Globalization.CultureInfo.InvariantCulture)
                End If
                If Not FileNode.SelectSingleNode("version") Is Nothing Then
                    fileDet.Version = FileNode.SelectSingleNode("version").InnerText
                End If

                NodeRet.Add(fileDet)

            Next

            Return NodeRet

        Catch ex As Exception
            Logger.WarnOut("[XMLFunctions.GetFiles -> Exception]", ex)
            Return Nothing
        End Try
    End Function

    Public Function GetFile(ByVal Keyname As String) As FileDetails
        Try
            Dim NodeRet As New FileDetails

            XMLSNode("updates/file")
            For Each FileNode As XmlNode In nodelist

                Dim currFile As String = FileNode.Attributes.GetNamedItem("name").Value

                ' String.Compare with two arguments is case-sensitive and culture-aware. The first
                ' matching element is returned, and later duplicates are ignored.
                If String.Compare(currFile, Keyname) = 0 Then
                    NodeRet.File = currFile
                    If Not FileNode.SelectSingleNode("server") Is Nothing Then
                        NodeRet.Server = FileNode.SelectSingleNode("server").InnerText
                    End If
                    If Not FileNode.SelectSingleNode("local") Is Nothing Then
                        NodeRet.Local = FileNode.SelectSingleNode("local").InnerText
                    End If
                    If Not FileNode.SelectSingleNode("type") Is Nothing Then
                        NodeRet.Type = FileNode.SelectSingleNode("type").InnerText
                    End If
                    If Not FileNode.SelectSingleNode("path") Is Nothing Then
                        NodeRet.Path = FileNode.SelectSingleNode("path").InnerText
                    End If
                    If Not FileNode.SelectSingleNode("update") Is Nothing Then
                        NodeRet.Update = Single.Parse(FileNode.SelectSingleNode("update").InnerText, Globalization.CultureInfo.InvariantCulture)
                    End If
                    If Not FileNode.SelectSingleNode("version") Is Nothing Then
                        NodeRet.Version = FileNode.SelectSingleNode("version").InnerText
                    End If

                    Return NodeRet
                End If

            Next

            ' No file element had a matching name.
            Return Nothing

        Catch ex As Exception
            Logger.WarnOut("[XMLFunctions.GetFile -> Exception]", ex)
            Return Nothing
        End Try
    End Function

    Class UpdatesValues
        Public Property Total As Single
        Public Property Official As String
    End Class
    Class FileDetails
        Public Property File As String
        Public Property Server As String
        Public Property Local As String
        Public Property Type As Integer
        Public Property Path As String
        Public Property Update As Single
        Public Property Version As String
    End Class
End Class

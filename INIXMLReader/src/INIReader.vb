Imports System.Xml

Namespace INIXMLReader

    ''' <summary>
    ''' Reads settings files written as sections of items, &lt;section&gt;&lt;item key="..." value="..."/&gt;,
    ''' under one root element. GetXMLSection gives the value of a key in a section, "" when the
    ''' section or the key is absent. The file is read again when another file is named.
    ''' </summary>
    Public Class INIReader

        Private mFileName As String
        Private mDoc As XmlDocument

        Public Sub New()
        End Sub

        Public Sub New(ByVal FileName As String)
            mFileName = FileName
        End Sub

        Public Function GetXMLSection(ByVal Section As String, ByVal Key As String) As String
            Return GetXMLSection(Section, Key, mFileName)
        End Function

        Public Function GetXMLSection(ByVal Section As String, ByVal Key As String, ByVal FileName As String) As String
            If mDoc Is Nothing OrElse FileName <> mFileName Then
                mDoc = New XmlDocument
                mDoc.Load(FileName)
                mFileName = FileName
            End If
            For Each sect As XmlNode In mDoc.DocumentElement.ChildNodes
                If sect.NodeType = XmlNodeType.Element AndAlso sect.Name = Section Then
                    For Each item As XmlNode In sect.ChildNodes
                        If item.NodeType = XmlNodeType.Element AndAlso item.Name = "item" _
                            AndAlso item.Attributes("key") IsNot Nothing AndAlso item.Attributes("key").Value = Key Then
                            If item.Attributes("value") Is Nothing Then Return ""
                            Return item.Attributes("value").Value
                        End If
                    Next
                End If
            Next
            Return ""
        End Function
    End Class
End Namespace

' Holds a group of ASetting objects, links each one back to this container, and persists the whole
' container as XML. Initialize assigns each setting's parent before calling its Initialize, which
' ASetting.Save relies on. Save serializes the runtime subclass, splices the result into
' RootNode's place in its tree and, when SaveDoc is set, asks it to save.
Imports System.Xml.Serialization
Imports System.Xml.Linq
Imports System.IO

Public MustInherit Class AConcreteSetting

    Protected Shared SettingSerializationFactory As XmlSerializerFactory = New XmlSerializerFactory

    Protected Property SaveDoc As XDocumentSaveExtension
    Protected Property RootNode As XElement

    Public MustOverride ReadOnly Property Settings As ASetting()

    ''' <summary>
    ''' Returns the first setting whose runtime type is T or derives from T. Returns Nothing when no
    ''' setting matches.
    ''' </summary>
    Public Overridable Function GetSetting(Of T As ASetting)() As T
        For Each seg As ASetting In Settings
            If TypeOf seg Is T Then
                Return seg
            End If
        Next
        Return Nothing

    End Function

    Public Overridable Sub Initialize()
        For Each [set] As ASetting In Settings
            [set].parent = Me
            [set].Initialize()
        Next
    End Sub

    Public Overridable Sub Save()
        ' The serializer is built from the runtime type, so the subclass's own members are
        ' written.
        Dim pSerializer = New XmlSerializer(Me.GetType)

        Dim mStream As MemoryStream = New MemoryStream()
        pSerializer.Serialize(mStream, Me)
        mStream.Position = 0

        If RootNode IsNot Nothing Then
            Dim node As XElement = XElement.Load(mStream)
            ' The new element takes the old one's place in its parent, and RootNode then tracks it
            ' so the next Save replaces it again.
            RootNode.ReplaceWith(node)
            RootNode = node
        Else
            RootNode = XElement.Load(mStream)
        End If

        If SaveDoc IsNot Nothing Then
            SaveDoc.Save()
        End If

    End Sub

End Class

' Loads and caches settings XML documents by category name, reading them from
' Resources/<name>Settings.xml. GetSettingsCategory returns the cached entry or loads the file.
' CreateSettingsCategory writes a defaults document to that path and caches it.
' HasSettingsCategory checks the cache first and then whether the file exists. Each cached entry
' pairs the document with its path, so Save writes it back where it came from.
Imports System.Xml.Serialization
Imports System.Xml
Imports System.Windows
Imports System.IO

Public Module XMLSettingsLibrary

    ''' <summary>
    ''' For example, the name Pump gives Resources/PumpSettings.xml, a relative path resolved
    ''' against the current working directory.
    ''' </summary>
    Private Const settingsString As String = "Resources/{0}Settings.xml"

    ''' <summary>
    ''' Shared across the whole module: every caller asking for a name gets the same XDocument
    ''' instance, so an edit made by one caller is seen by all.
    ''' </summary>
    Private loadedElementRoots As New Dictionary(Of String, XDocumentSaveExtension)

    Public Function GetSettingsCategory(name As String) As XDocumentSaveExtension
        If loadedElementRoots.ContainsKey(name) Then
            Return loadedElementRoots(name)
        End If

        Dim filePath = String.Format(XMLSettingsLibrary.settingsString, name)
        ' XDocument.Load throws when the file is missing, so callers check HasSettingsCategory or
        ' call CreateSettingsCategory first.
        Dim xDoc = XDocument.Load(filePath)
        Dim saveableXDoc As New XDocumentSaveExtension(xDoc, filePath)
        loadedElementRoots.Add(name, saveableXDoc)
        Return saveableXDoc
    End Function

    ''' <summary>
    ''' Determines whether the library can locate settings file for the specified instrument
    ''' </summary>
    ''' <param name="name">The instrument name to check</param>
    ''' <returns>True if the instrument/settings name could be found in the library and false otherwise.</returns>
    Public Function HasSettingsCategory(name As String) As Boolean
        If loadedElementRoots.ContainsKey(name) Then
            Return True
        End If

        Dim filePath = String.Format(XMLSettingsLibrary.settingsString, name)

        Return New FileInfo(filePath).Exists
    End Function

    Public Function CreateSettingsCategory(name As String, defaults As XDocument) As XDocumentSaveExtension
        Dim filePath = String.Format(XMLSettingsLibrary.settingsString, name)
        ' Overwrites any existing file. If the name is already cached, the Add below throws, but
        ' only after the file has been written.
        defaults.Save(filePath)

        Dim saveableXDoc As New XDocumentSaveExtension(defaults, filePath)
        loadedElementRoots.Add(name, saveableXDoc)

        Return saveableXDoc
    End Function

    Public Class XDocumentSaveExtension
        Public ReadOnly Property Document As XDocument
        Public ReadOnly Property Filename As String

        Public Sub Save()
            Document.Save(Filename)
        End Sub

        Friend Sub New(doc As XDocument, fName As String)
            Document = doc
            Filename = fName
        End Sub
    End Class
End Module

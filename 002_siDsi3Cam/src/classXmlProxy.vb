' Keeps program settings as named string values grouped into named categories, holds them in
' memory and round-trips them through a small XML file. The constructor reads the file once,
' ReadSetting and SetSetting find or create entries by case-insensitive name, and Write saves the
' whole tree back. In the file, the root element's children are categories, and each child of a
' category is a setting holding one text value; a file-name comment and an optional user comment
' come first. Categories and settings are structures kept in CollectionBase lists, so an edit
' sticks only when it is written back into a list slot or goes through the shared Settings
' collection reference.
Option Explicit On

Imports System
Imports System.Xml
Imports System.IO
Imports System.Collections

Public Class classXmlProxy


    ''' <summary>
    ''' Holds one name/value pair. Because it is a structure, each lookup hands back a copy, and
    ''' changing that copy leaves the stored entry as it was.
    ''' </summary>
    Private structure Setting
        Public sVarName As String
        Public sValue As String
    End Structure

    ''' <summary>
    ''' A category is copied like any structure, but its Settings field points at one shared
    ''' collection, so settings added through any copy land in the stored category.
    ''' </summary>
    Private Structure Category
        Public sCategoryName As String
        Public Settings As SettingsCollection
    End Structure

    Private Class SettingsCollection
        Inherits System.Collections.CollectionBase

        ''' <summary>
        ''' Returns the entry as stored at the index List.Add reports, not the argument itself.
        ''' </summary>
        Public Function Add(ByVal setting As Setting) As Setting

            Dim nIndex As Integer = Me.List.Add(setting)
            Return CType(Me.List.Item(nIndex), Setting)

        End Function

        Public Function Delete(ByVal nIndex As Integer) As Boolean

            If (nIndex >= 0) And (nIndex < Me.List.Count) Then

                Me.List.RemoveAt(nIndex)
                Return True

            End If
            Return False

        End Function

        Public Function GetSetting(ByVal nIndex As Integer) As Setting

            GetSetting = Nothing

            If (nIndex >= 0) And (nIndex < Me.List.Count) Then

                Return CType(Me.List.Item(nIndex), Setting)

            End If

        End Function

        ''' <summary>
        ''' Matches sVarName case-insensitively, and the first match wins. On a miss it returns a
        ''' default Setting, which callers detect by its sVarName being Nothing.
        ''' </summary>
        Default Public ReadOnly Property Find(ByVal sSettingName As String) As Setting
            Get

                For i As Integer = 0 To Me.List.Count - 1

                    If Me.List(i).sVarName.ToLower = sSettingName.ToLower Then

                        Return CType(Me.List(i), classXmlProxy.Setting)

                    End If

                Next

                Return Nothing

            End Get
        End Property

        ''' <summary>
        ''' The getter returns the value of the first case-insensitive match, or Nothing when the
        ''' name is absent.
        ''' </summary>
        Public Property VarName(ByVal sVarName As String) As String
            Get


                For i As Integer = 0 To Me.List.Count - 1

                    If Me.List(i).sVarName.ToLower = sVarName.ToLower Then

                        Return CType(Me.List(i).sValue, String)

                    End If

                Next

                Return Nothing

            End Get
            Set(ByVal Value As String)

                ' Entries are structures, so the setter replaces a match by writing a new Setting
                ' into its slot. The stored name takes the casing passed in: setting "Gain" over a
                ' stored "gain" renames it to "Gain".
                For i As Integer = 0 To Me.List.Count - 1

                    If Me.List(i).sVarName.ToLower = sVarName.ToLower Then

                        Dim setting As classXmlProxy.Setting

                        setting.sVarName = sVarName
                        setting.sValue = Value
                        Me.List(i) = setting

                        Return

                    End If

                Next

                ' When no name matches, the setter appends a new setting, so it both updates and
                ' creates.
                Dim newsetting As classXmlProxy.Setting
                newsetting.sVarName = sVarName
                newsetting.sValue = Value
                Me.Add(newsetting)

            End Set
        End Property

    End Class

    Private Class CategoryCollection
        Inherits System.Collections.CollectionBase
        Public Function Add(ByVal cat As Category) As Category

            Dim nIndex As Integer = Me.List.Add(cat)
            Return CType(Me.List.Item(nIndex), Category)

        End Function

        Public Function Delete(ByVal nIndex As Integer) As Boolean

            If (nIndex >= 0) And (nIndex < Me.List.Count) Then

                Me.List.RemoveAt(nIndex)
                Return True

            End If
            Return False

        End Function

        ''' <summary>
        ''' An index out of range, negative included, yields a default Category whose name is
        ''' Nothing and which has no Settings collection.
        ''' </summary>
        Default Public ReadOnly Property GetCategory(ByVal nIndex As Integer) As Category
            Get

                GetCategory = Nothing

                If (nIndex >= 0) And (nIndex < List.Count) Then

                    Return CType(Me.List(nIndex), Category)

                End If

                Return Nothing

            End Get
        End Property

        ''' <summary>
        ''' A miss returns a default Category, which callers recognise by sCategoryName = Nothing.
        ''' </summary>
        Public Function Find(ByVal sCategoryName As String) As Category

            For i As Integer = 0 To List.Count - 1

                If Me.List(i).sCategoryName.ToLower = sCategoryName.ToLower Then

                    Return CType(Me.List(i), classXmlProxy.Category)

                End If

            Next

            Return Nothing

        End Function

    End Class

    Private m_sFileName As String
    Private m_Categories As CategoryCollection
    ''' <summary>
    ''' Save writes this name as given, but Load replaces it with the lowercased name of the file's
    ''' first element.
    ''' </summary>
    Private m_sRootTitle As String = "Root"
    ''' <summary>
    ''' Free text written after the file-name comment; when it is empty, no comment is written.
    ''' </summary>
    Private m_sComment As String = ""

    Public Property Root As String
        Get
            Return m_sRootTitle
        End Get
        Set(ByVal value As String)
            m_sRootTitle = value
        End Set
    End Property

    Public Property Comment As String
        Get
            Return m_sComment
        End Get
        Set(ByVal value As String)
            m_sComment = value
        End Set
    End Property

    Public Property FileName As String
        Get
            Return m_sFileName
        End Get
        Set(ByVal value As String)
            m_sFileName = value
        End Set
    End Property

    ''' <summary>
    ''' The collection must exist before Read, since Load calls ClearAll on it. A missing file
    ''' leaves the proxy empty but keeps the name for a later Write.
    ''' </summary>
    Public Sub New(ByVal sFileName As String)

        m_Categories = New CategoryCollection
        Read(sFileName)

    End Sub

    ''' <summary>
    ''' An empty argument reuses the stored file name, and any other value replaces it. Returns
    ''' False without touching memory when the file does not exist; otherwise returns whatever Load
    ''' returns.
    ''' </summary>
    Public Function Read(Optional ByVal sFileName As String = "") As Boolean

        If sFileName = "" Then
            sFileName = m_sFileName
        Else
            m_sFileName = sFileName
        End If

        Dim bOK As Boolean = False

        If (System.IO.File.Exists(m_sFileName)) Then bOK = Load(m_sFileName)

        Return bOK

    End Function

    ''' <summary>
    ''' Uses the same file-name rule as Read. Exceptions from Save are not caught here and reach the
    ''' caller.
    ''' </summary>
    Public Function Write(Optional ByVal sFileName As String = "") As Boolean

        If sFileName = "" Then
            sFileName = m_sFileName
        Else
            m_sFileName = sFileName
        End If

        Return Save(sFileName)

    End Function

    ''' <summary>
    ''' Reading also creates entries: a missing category or setting is added, the setting holding
    ''' sDefault, so the next Write stores that default if it is not empty. Errors show a message
    ''' box and return sDefault.
    ''' </summary>
    Public Function ReadSetting(ByVal sCategory As String, ByVal sVarName As String, Optional ByVal sDefault As String = "") As String

        Try

            Dim cat As classXmlProxy.Category
            Dim setting As classXmlProxy.Setting

            cat = m_Categories.Find(sCategory)

            ' In Visual Basic a string equals Nothing when it is Nothing or empty, so both a miss
            ' from Find and a category named "" take this branch.
            If (cat.sCategoryName = Nothing) Then

                ' Blanks the copy before filling it. The copy returned by Add is kept, so its
                ' Settings reference is the one stored in the list.
                cat = Nothing
                cat.sCategoryName = sCategory
                cat.Settings = New SettingsCollection
                cat = m_Categories.Add(cat)

            End If

            ' This acts on the stored category because the copy shares its Settings reference.
            setting = cat.Settings.Find(sVarName)

            If (setting.sVarName = Nothing) Then

                setting = Nothing
                setting.sVarName = sVarName
                setting.sValue = sDefault
                setting = cat.Settings.Add(setting)

            End If

            Return setting.sValue

        Catch ex As System.Exception

            MsgBox(ex.Message)
            Return sDefault

        End Try

    End Function


    Public Function SetSetting(ByVal sCategory As String, ByVal sVarName As String, ByVal sValue As String) As Boolean


        Try

            Dim cat As classXmlProxy.Category
            Dim setting As classXmlProxy.Setting

            ' When the category exists, the VarName setter updates the matching setting in place
            ' or appends it.
            For i As Integer = 0 To m_Categories.Count - 1

                If m_Categories(i).sCategoryName.ToLower = sCategory.ToLower Then

                    m_Categories(i).Settings.VarName(sVarName) = sValue
                    Return True

                End If

            Next

            ' Reached only when no category matched above, so a new category is created and the
            ' setting is appended to its empty collection.
            cat = m_Categories.Find(sCategory)

            If (cat.sCategoryName = Nothing) Then

                cat = Nothing
                cat.sCategoryName = sCategory
                cat.Settings = New SettingsCollection
                cat = m_Categories.Add(cat)

            End If

            setting = cat.Settings.Find(sVarName)

            If (setting.sVarName = Nothing) Then

                setting = Nothing
                setting.sVarName = sVarName
                setting.sValue = sValue
                cat.Settings.Add(setting)

            Else

                setting.sValue = sValue

            End If

        Catch ex As System.Exception

            MsgBox(ex.Message)
            Return False

        End Try

        Return True

    End Function


    ''' <summary>
    ''' Empties every category's settings before dropping the categories themselves.
    ''' </summary>
    Public Sub ClearAll()

        Dim cat As classXmlProxy.Category

        For Each cat In m_Categories

            cat.Settings.Clear()

        Next

        m_Categories.Clear()

    End Sub

    ''' <summary>
    ''' Replaces the memory contents with the file's tree. Returns True at the root's end tag, and
    ''' False if the document ends early or an exception occurs, which is shown in a message box.
    ''' The reader is closed on every path.
    ''' </summary>
    Private Function Load(ByVal sFilename As String) As Boolean

        ' The reader opens the file at its first Read, inside the Try, so the Catch can close it.
        Dim reader As XmlTextReader = New XmlTextReader(sFilename)

        Try

            ' Dropping whitespace nodes means the loops see only elements, text, comments and end
            ' tags.
            reader.WhitespaceHandling = WhitespaceHandling.None
            reader.XmlResolver = Nothing

            ' Clearing comes before parsing, so a failed load leaves only what was read before the
            ' failure.
            ClearAll()

            While reader.Read()

                If (reader.NodeType = XmlNodeType.Element) Then

                    ' The first element is taken as the root, and its lowercased name replaces
                    ' Root.
                    m_sRootTitle = (reader.LocalName.ToLower)

                    Dim bCatsRead As Boolean = True

                    While bCatsRead

                        If reader.Read() = False Then

                            reader.Close()
                            Return False

                        End If

                        If (reader.NodeType = XmlNodeType.EndElement) Then

                            ' The root's end tag: every category has been read.
                            reader.Close()
                            Return True

                        Else

                            If reader.NodeType = XmlNodeType.Element Then

                                Dim cat As New Category

                                cat.sCategoryName = reader.LocalName
                                cat.Settings = New SettingsCollection
                                ' The category is added before its settings are read; settings
                                ' added later through cat.Settings still reach it through the
                                ' shared collection.
                                m_Categories.Add(cat)

                                ' A category with no settings may be one empty element.
                                Dim bVarsRead As Boolean = Not reader.IsEmptyElement

                                While bVarsRead

                                    If reader.Read() = False Then

                                        reader.Close()
                                        Return False

                                    End If

                                    ' Only the category's own end tag ends this loop. End tags of
                                    ' settings fall through and are ignored, and deeper nested
                                    ' elements are also read as settings.
                                    If (reader.NodeType = XmlNodeType.EndElement And reader.LocalName.ToLower = cat.sCategoryName.ToLower) Then

                                        bVarsRead = False

                                    Else

                                        If reader.NodeType = XmlNodeType.Element Then

                                            Dim setting As New Setting

                                            setting.sVarName = reader.LocalName

                                            ' Skips ahead to the element's text node, which holds
                                            ' the setting's value. An empty element, or one that
                                            ' ends with no text, gives "".
                                            If Not reader.IsEmptyElement Then
                                                Do

                                                    If reader.Read() = False Then

                                                        reader.Close()
                                                        Return False

                                                    End If

                                                Loop While (reader.NodeType <> XmlNodeType.Text And reader.NodeType <> XmlNodeType.EndElement)
                                            End If

                                            ' For example, <gain>5</gain> stops on the text node
                                            ' and stores "5", while <gain></gain> stops on the end
                                            ' tag and stores "".
                                            setting.sValue = If(reader.NodeType = XmlNodeType.Text, reader.Value, "")
                                            cat.Settings.Add(setting)

                                        End If

                                    End If

                                End While

                            End If

                        End If

                    End While

                Else

                    ' Handles comments outside the root. Save's file-name comment is skipped by
                    ' its prefix, so only the user comment is kept, and the last such comment
                    ' wins.
                    If (reader.NodeType = XmlNodeType.Comment) Then

                        If Not (reader.Value.StartsWith("This file is named ")) Then

                            m_sComment = reader.Value

                        End If

                    ElseIf (reader.NodeType = XmlNodeType.EndElement) Then

                        If (reader.LocalName.ToLower = m_sRootTitle.ToLower) Then

                            reader.Close()
                            Return True

                        End If

                    End If

                End If

            End While

            ' The document ended without the root's end tag, so the function returns the default
            ' False.
            reader.Close()

        Catch ex As System.Exception

            reader.Close()
            MsgBox("Exception reading XML data for file: " + sFilename + vbCrLf + ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Writes the whole tree, overwriting the file; a Nothing encoding gives UTF-8 output. Settings
    ''' with an empty value are left out, so after a reload they count as missing and ReadSetting
    ''' falls back to its default. The writer is closed even if writing throws, and exceptions go to
    ''' the caller.
    ''' </summary>
    Private Function Save(ByVal sFileName As String) As Boolean

        Dim writer As XmlTextWriter = New XmlTextWriter(sFileName, Nothing)

        Try
            writer.WriteStartDocument()
            ' Load recognises this comment by its prefix and does not take it as the user comment.
            writer.WriteComment("This file is named " + sFileName)
            If Not (m_sComment = "") Then
                writer.WriteComment(m_sComment)
            End If
            writer.WriteStartElement(m_sRootTitle)

            Dim cat As Category
            Dim setting As Setting

            For Each cat In m_Categories

                writer.WriteStartElement(cat.sCategoryName)
                For Each setting In cat.Settings
                    If Not (setting.sValue = "") Then
                        writer.WriteElementString(setting.sVarName, setting.sValue)
                    End If
                Next
                ' A category always gets its end tag, even with no settings, as Load expects.
                writer.WriteFullEndElement()

            Next

            writer.WriteEndElement()
            writer.WriteEndDocument()
        Finally
            writer.Close()
        End Try
        Return True

    End Function

End Class

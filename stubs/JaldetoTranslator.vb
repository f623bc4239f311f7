' Stand-in for the DTM framework's GUI translator (JALDETO.GUI.CJaldetoPrivateGUITranslator):
' loads dictionary files by name from the environment's AppPath and translates the registered
' controls into the current language.
Imports System.Data
Imports System.IO
Imports IKS.DTM.PrivateFunctions

Namespace JALDETO.GUI

    ''' <summary>A control whose text the translator sets from its TranslatorKey.</summary>
    Public Interface ITranslatable
        Sub SetLanguage(ByVal a_Translator As CJaldetoPrivateGUITranslator)
    End Interface

    ''' <summary>
    ''' A dictionary file is "NAME.xml" in AppPath or in AppPath\XMLData: a data set whose table
    ''' "Entry" has a column "Key" and one column a language ("en", "de", ...). A missing file or
    ''' table adds nothing; a missing key gives the key itself, a missing language the English text.
    ''' </summary>
    Public Class CJaldetoPrivateGUITranslator

        Public Const DEFAULT_LANGUAGE As String = "en"

        Private ReadOnly m_env As IAppEnvironment
        Private ReadOnly m_Entries As New Dictionary(Of String, Dictionary(Of String, String))
        Private ReadOnly m_Controls As New List(Of Control)
        Private m_Language As String = DEFAULT_LANGUAGE

        Public Sub New(ByVal a_env As IAppEnvironment)
            m_env = a_env
            If a_env IsNot Nothing AndAlso Not String.IsNullOrEmpty(a_env.Language) Then m_Language = a_env.Language
        End Sub

        ''' <summary>Loads the dictionary; a_ReplaceEntries lets it overwrite keys loaded before.</summary>
        Public Sub New(ByVal a_env As IAppEnvironment, ByVal a_DictionaryFile As String, ByVal a_ReplaceEntries As Boolean)
            Me.New(a_env)
            AddDictionaryFile(a_DictionaryFile, a_ReplaceEntries)
        End Sub

        Public Sub AddDictionaryFile(ByVal a_DictionaryFile As String)
            AddDictionaryFile(a_DictionaryFile, False)
        End Sub

        Private Sub AddDictionaryFile(ByVal a_DictionaryFile As String, ByVal a_ReplaceEntries As Boolean)
            If m_env Is Nothing OrElse String.IsNullOrEmpty(m_env.AppPath) Then Exit Sub
            For Each folder As String In {m_env.AppPath, Path.Combine(m_env.AppPath, "XMLData")}
                Dim file As String = Path.Combine(folder, a_DictionaryFile & ".xml")
                If Not IO.File.Exists(file) Then Continue For
                Dim ds As New DataSet
                ds.ReadXml(file)
                If Not ds.Tables.Contains("Entry") Then Exit Sub
                Dim table As DataTable = ds.Tables("Entry")
                For Each row As DataRow In table.Rows
                    Dim key As String = Convert.ToString(row("Key"))
                    If m_Entries.ContainsKey(key) AndAlso Not a_ReplaceEntries Then Continue For
                    Dim texts As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                    For Each column As DataColumn In table.Columns
                        If column.ColumnName <> "Key" AndAlso Not row.IsNull(column) Then texts(column.ColumnName) = Convert.ToString(row(column)).Replace("\n", vbCrLf)
                    Next
                    m_Entries(key) = texts
                Next
                Exit Sub
            Next
        End Sub

        Public Function GetEntry(ByVal a_Key As String) As String
            If a_Key Is Nothing Then Return ""
            Dim texts As Dictionary(Of String, String) = Nothing
            If Not m_Entries.TryGetValue(a_Key, texts) Then Return a_Key
            Dim text As String = Nothing
            If texts.TryGetValue(m_Language, text) OrElse texts.TryGetValue(DEFAULT_LANGUAGE, text) Then Return text
            Return a_Key
        End Function

        Public Sub RegisterCtrl(ByVal a_Control As Control)
            If Not m_Controls.Contains(a_Control) Then m_Controls.Add(a_Control)
        End Sub

        ''' <summary>Switches to the language and sets the text of every registered control.</summary>
        Public Sub RunTranslation(ByVal a_Language As String)
            If Not String.IsNullOrEmpty(a_Language) Then m_Language = a_Language
            For Each ctrl As Control In m_Controls
                If TypeOf ctrl Is ITranslatable Then DirectCast(ctrl, ITranslatable).SetLanguage(Me)
            Next
        End Sub
    End Class

End Namespace

' Stand-in for the DTM framework's parameter control (JALDETO.GUI.Controls.CParameterControl):
' caption, an editor chosen by ControlType and the unit, bound to a function argument.
Imports System.Data
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports IKS.DTM.PrivateFunctions

Namespace JALDETO.GUI.Controls

    ''' <summary>
    ''' Value is the device's value; the editor shows it multiplied by Conversion and formatted
    ''' with Edit (a printf format), or converted by the GDCLib function set with
    ''' SetConversionMethodInfo. A selection list takes its entries (columns Value and Text) from
    ''' the table named by Edit in the DTM data model. DataState turns invalid when the entry can't
    ''' be taken.
    ''' </summary>
    Public Class CParameterControl
        Inherits UserControl
        Implements ITranslatable

        Public Enum e_ParamType
            PARAM_VALUE = 0
            PARAM_COMBOBOX = 1
            Combo_Box = 1
            PARAM_STRING = 2
            StringEdit = 3
            Ctrl_Selection = 4
        End Enum

        Public Enum e_DataState
            VALID = 0
            INVALID = 1
        End Enum

        Private ReadOnly m_CaptionLabel As New Label With {.AutoSize = False, .TextAlign = ContentAlignment.MiddleLeft}
        Private ReadOnly m_UnitLabel As New Label With {.AutoSize = False, .TextAlign = ContentAlignment.MiddleLeft}
        Private m_Editor As Control
        Private m_ControlType As e_ParamType = e_ParamType.PARAM_VALUE
        Private m_Edit As String = ""
        Private m_Conversion As Double = 1
        Private m_Splitter1Pos As Integer = 40
        Private m_Splitter2Pos As Integer = 20
        Private m_DeviceValue As String = ""
        Private m_FuncArg As IFunctionArgument
        Private m_ConversionDll As String
        Private m_ConversionMethod As String
        Private m_ConversionArgs() As IFunctionArgument
        Private m_SelectionValues As New List(Of String)
        Private m_SelectionTexts As New List(Of String)
        Private m_Translator As CJaldetoPrivateGUITranslator
        Private m_Rendering As Boolean

        Public Event DataChangedByUser(ByVal sender As CParameterControl)

        Public Sub New()
            Size = New Size(480, 24)
            Controls.Add(m_UnitLabel)
            Controls.Add(m_CaptionLabel)
            CreateEditor()
        End Sub

        Public Property AppEnv() As IAppEnvironment
        Public Property TranslatorKey() As String = ""
        Public Property StringLength() As Integer = 256
        Public Property DataState() As e_DataState = e_DataState.VALID

        Public Property Caption() As String
            Get
                Return m_CaptionLabel.Text
            End Get
            Set(ByVal value As String)
                m_CaptionLabel.Text = value
            End Set
        End Property

        Public Property Unit() As String
            Get
                Return m_UnitLabel.Text
            End Get
            Set(ByVal value As String)
                m_UnitLabel.Text = value
            End Set
        End Property

        Public Property Splitter1Pos() As Integer
            Get
                Return m_Splitter1Pos
            End Get
            Set(ByVal value As Integer)
                m_Splitter1Pos = value
                OnLayout(Nothing)
            End Set
        End Property

        Public Property Splitter2Pos() As Integer
            Get
                Return m_Splitter2Pos
            End Get
            Set(ByVal value As Integer)
                m_Splitter2Pos = value
                OnLayout(Nothing)
            End Set
        End Property

        Public Property ControlType() As e_ParamType
            Get
                Return m_ControlType
            End Get
            Set(ByVal value As e_ParamType)
                m_ControlType = value
                CreateEditor()
            End Set
        End Property

        Public Property Edit() As String
            Get
                Return m_Edit
            End Get
            Set(ByVal value As String)
                m_Edit = If(value, "")
                Render()
            End Set
        End Property

        Public Property Conversion() As Double
            Get
                Return m_Conversion
            End Get
            Set(ByVal value As Double)
                m_Conversion = value
                Render()
            End Set
        End Property

        Public Property FuncArg() As IFunctionArgument
            Get
                Return m_FuncArg
            End Get
            Set(ByVal value As IFunctionArgument)
                m_FuncArg = value
                If value IsNot Nothing Then
                    m_DeviceValue = value.Value
                    If value.Name <> "" Then m_CaptionLabel.Text = value.Name
                End If
                Render()
            End Set
        End Property

        ''' <summary>The device's value of the entry.</summary>
        Public Property Value() As String
            Get
                Return TakeEntry()
            End Get
            Set(ByVal value As String)
                m_DeviceValue = If(value, "")
                Render()
            End Set
        End Property

        Public ReadOnly Property IntValue() As Integer
            Get
                Dim d As Double
                Double.TryParse(Value, NumberStyles.Float, CultureInfo.InvariantCulture, d)
                Return CInt(Math.Round(d))
            End Get
        End Property

        ''' <summary>Converts through the named public shared function of the named assembly.</summary>
        Public Sub SetConversionMethodInfo(ByVal a_Dll As String, ByVal a_Method As String, ByVal a_Args() As IFunctionArgument)
            m_ConversionDll = a_Dll
            m_ConversionMethod = a_Method
            m_ConversionArgs = a_Args
            Render()
        End Sub

        Public Sub SetLanguage(ByVal a_Translator As CJaldetoPrivateGUITranslator) Implements ITranslatable.SetLanguage
            m_Translator = a_Translator
            If TranslatorKey <> "" Then
                Caption = a_Translator.GetEntry(TranslatorKey)
            ElseIf m_FuncArg IsNot Nothing AndAlso m_FuncArg.Name <> "" Then
                Caption = a_Translator.GetEntry(m_FuncArg.Name)
            End If
            ' The list's texts change with the language; the entry stays.
            If IsSelection() Then
                m_DeviceValue = TakeEntry()
                Render()
            End If
        End Sub

        Private Function IsSelection() As Boolean
            Return m_ControlType = e_ParamType.PARAM_COMBOBOX OrElse m_ControlType = e_ParamType.Ctrl_Selection
        End Function

        Private Sub CreateEditor()
            If m_Editor IsNot Nothing Then
                Controls.Remove(m_Editor)
                m_Editor.Dispose()
            End If
            If IsSelection() Then
                Dim combo As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
                AddHandler combo.SelectedIndexChanged, AddressOf Editor_Changed
                m_Editor = combo
            Else
                Dim box As New TextBox
                AddHandler box.TextChanged, AddressOf Editor_Changed
                m_Editor = box
            End If
            Controls.Add(m_Editor)
            OnLayout(Nothing)
            Render()
        End Sub

        Protected Overrides Sub OnLayout(ByVal e As LayoutEventArgs)
            If m_Editor Is Nothing Then Exit Sub
            Dim captionWidth As Integer = Width * m_Splitter1Pos \ 100
            Dim unitWidth As Integer = Width * m_Splitter2Pos \ 100
            m_CaptionLabel.SetBounds(0, 0, captionWidth, Height)
            m_Editor.SetBounds(captionWidth, 0, Math.Max(20, Width - captionWidth - unitWidth), Height)
            m_UnitLabel.SetBounds(Width - unitWidth, 0, unitWidth, Height)
        End Sub

        Private Sub Render()
            If m_Editor Is Nothing Then Exit Sub
            m_Rendering = True
            Try
                If IsSelection() Then
                    LoadSelection()
                    Dim combo As ComboBox = DirectCast(m_Editor, ComboBox)
                    combo.Items.Clear()
                    For Each text As String In m_SelectionTexts
                        combo.Items.Add(If(m_Translator Is Nothing, text, m_Translator.GetEntry(text)))
                    Next
                    combo.SelectedIndex = m_SelectionValues.IndexOf(m_DeviceValue)
                Else
                    m_Editor.Text = DeviceToShown(m_DeviceValue)
                End If
                DataState = e_DataState.VALID
            Finally
                m_Rendering = False
            End Try
        End Sub

        Private Sub Editor_Changed(ByVal sender As Object, ByVal e As EventArgs)
            If m_Rendering Then Exit Sub
            TakeEntry()
            RaiseEvent DataChangedByUser(Me)
        End Sub

        ''' <summary>The entry as the device's value; sets DataState.</summary>
        Private Function TakeEntry() As String
            If IsSelection() Then
                Dim index As Integer = DirectCast(m_Editor, ComboBox).SelectedIndex
                DataState = If(index >= 0 OrElse m_SelectionValues.Count = 0, e_DataState.VALID, e_DataState.INVALID)
                Return If(index >= 0 AndAlso index < m_SelectionValues.Count, m_SelectionValues(index), m_DeviceValue)
            End If
            Dim shown As String = m_Editor.Text
            Dim device As String = ShownToDevice(shown)
            DataState = If(device Is Nothing, e_DataState.INVALID, e_DataState.VALID)
            Return If(device, shown)
        End Function

        Private Function DeviceToShown(ByVal a_device As String) As String
            If m_ControlType = e_ParamType.PARAM_STRING OrElse m_ControlType = e_ParamType.StringEdit Then Return a_device
            If m_ConversionMethod IsNot Nothing Then Return CallConversion(1, a_device)
            Dim d As Double
            If Not Double.TryParse(a_device, NumberStyles.Float, CultureInfo.InvariantCulture, d) Then Return a_device
            d *= m_Conversion
            If m_Edit.Contains("%") Then Return IXRIRIO.CommonTools2.CAnsiCFormatter.formatString(m_Edit, d)
            Return d.ToString(CultureInfo.InvariantCulture)
        End Function

        ''' <summary>Nothing when the shown text can't be taken.</summary>
        Private Function ShownToDevice(ByVal a_shown As String) As String
            If m_ControlType = e_ParamType.PARAM_STRING OrElse m_ControlType = e_ParamType.StringEdit Then
                Return If(a_shown.Length <= StringLength, a_shown, Nothing)
            End If
            Dim d As Double
            If Not Double.TryParse(a_shown, NumberStyles.Float, CultureInfo.InvariantCulture, d) Then Return Nothing
            If m_ConversionMethod IsNot Nothing Then
                Dim device As String = CallConversion(0, a_shown)
                Return If(device = "", Nothing, device)
            End If
            If m_Conversion = 0 Then Return Nothing
            Return (d / m_Conversion).ToString("R", CultureInfo.InvariantCulture)
        End Function

        Private Function CallConversion(ByVal a_direction As Integer, ByVal a_value As String) As String
            Dim method As MethodInfo = FindConversion()
            If method Is Nothing Then Return a_value
            Dim args As New List(Of IFunctionArgument)
            args.Add(New HostStandIns.CFunctionArgument With {.IntValue = a_direction})
            args.Add(New HostStandIns.CFunctionArgument With {.Value = a_value})
            args.AddRange(m_ConversionArgs)
            Return Convert.ToString(method.Invoke(Nothing, New Object() {args.ToArray(), AppEnv}))
        End Function

        Private Function FindConversion() As MethodInfo
            Dim assembly As Assembly = Nothing
            For Each loaded As Assembly In AppDomain.CurrentDomain.GetAssemblies()
                If Not loaded.IsDynamic AndAlso String.Compare(Path.GetFileName(loaded.Location), m_ConversionDll, True) = 0 Then assembly = loaded
            Next
            If assembly Is Nothing AndAlso AppEnv IsNot Nothing Then
                Dim file As String = Path.Combine(AppEnv.AppPath, m_ConversionDll)
                If IO.File.Exists(file) Then assembly = Assembly.LoadFrom(file)
            End If
            If assembly Is Nothing Then Return Nothing
            For Each type As Type In assembly.GetTypes()
                Dim method As MethodInfo = type.GetMethod(m_ConversionMethod, BindingFlags.Public Or BindingFlags.Static)
                If method IsNot Nothing Then Return method
            Next
            Return Nothing
        End Function

        Private Sub LoadSelection()
            m_SelectionValues.Clear()
            m_SelectionTexts.Clear()
            If AppEnv Is Nothing OrElse m_Edit = "" Then Exit Sub
            For Each file As String In {Path.Combine(AppEnv.AppPath, "XMLData", "DTMDataModel.xml"), Path.Combine(AppEnv.AppPath, "..", "XMLData", "DTMDataModel.xml")}
                If Not IO.File.Exists(file) Then Continue For
                Dim ds As New DataSet
                ds.ReadXml(file)
                If Not ds.Tables.Contains(m_Edit) Then Exit Sub
                For Each row As DataRow In ds.Tables(m_Edit).Rows
                    m_SelectionValues.Add(Convert.ToString(row("Value")))
                    m_SelectionTexts.Add(Convert.ToString(row("Text")))
                Next
                Exit Sub
            Next
        End Sub
    End Class

End Namespace

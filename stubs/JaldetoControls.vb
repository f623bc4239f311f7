' Stand-ins for the DTM framework's GUI controls (JALDETO.GUI.Controls): a translated button and
' label, the wizard bar of the methods, and the parameter control.
Namespace JALDETO.GUI.Controls

    Public Class CJaldetoButton
        Inherits Button
        Implements ITranslatable

        Public Property TranslatorKey() As String = ""
        Public Property ParentBackColorWhite() As Boolean

        Public Sub SetLanguage(ByVal a_Translator As CJaldetoPrivateGUITranslator) Implements ITranslatable.SetLanguage
            If TranslatorKey <> "" Then Text = a_Translator.GetEntry(TranslatorKey)
        End Sub
    End Class

    ''' <summary>A label in a panel; the label itself is Controls(0).</summary>
    Public Class CJaldetoLabel
        Inherits UserControl
        Implements ITranslatable

        Private ReadOnly m_Label As New Label

        Public Sub New()
            m_Label.Dock = DockStyle.Fill
            m_Label.AutoSize = False
            Controls.Add(m_Label)
            Size = New Size(200, 20)
        End Sub

        Public Property TranslatorKey() As String = ""

        Public Property Caption() As String
            Get
                Return m_Label.Text
            End Get
            Set(ByVal value As String)
                m_Label.Text = value
            End Set
        End Property

        Public Overrides Property Text() As String
            Get
                Return m_Label.Text
            End Get
            Set(ByVal value As String)
                m_Label.Text = value
            End Set
        End Property

        Public Sub SetLanguage(ByVal a_Translator As CJaldetoPrivateGUITranslator) Implements ITranslatable.SetLanguage
            If TranslatorKey <> "" Then m_Label.Text = a_Translator.GetEntry(TranslatorKey)
        End Sub
    End Class

    ''' <summary>
    ''' The wizard bar: Back, Next and Cancel move State (Next past Steps starts again at 0, Cancel
    ''' goes to 0) and raise StateChanged with the button and the new state. Setting State from
    ''' code raises nothing.
    ''' </summary>
    Public Class CJaldetoProgressBar
        Inherits UserControl

        Public ReadOnly BackButton As New CJaldetoButton With {.Text = "< Back", .TranslatorKey = "CAP_Back"}
        Public ReadOnly NextButton As New CJaldetoButton With {.Text = "Next >", .TranslatorKey = "CAP_Next"}
        Public ReadOnly CancelButton As New CJaldetoButton With {.Text = "Cancel", .TranslatorKey = "CAP_Cancel"}
        Private ReadOnly m_StepLabel As New Label With {.AutoSize = False, .TextAlign = ContentAlignment.MiddleLeft}
        Private m_State As Integer
        Private m_Steps As Integer = 3

        Public Event StateChanged(ByVal sender As CJaldetoButton, ByVal NewState As Integer)

        Public Sub New()
            Size = New Size(600, 50)
            Dock = DockStyle.Bottom
            Dim x As Integer = 120
            m_StepLabel.SetBounds(8, 12, 100, 24)
            Controls.Add(m_StepLabel)
            For Each button As CJaldetoButton In {BackButton, NextButton, CancelButton}
                button.SetBounds(x, 12, 90, 26)
                Controls.Add(button)
                AddHandler button.Click, AddressOf Button_Click
                x += 100
            Next
            ShowState()
        End Sub

        Public Property Steps() As Integer
            Get
                Return m_Steps
            End Get
            Set(ByVal value As Integer)
                m_Steps = value
                ShowState()
            End Set
        End Property

        Public Property State() As Integer
            Get
                Return m_State
            End Get
            Set(ByVal value As Integer)
                m_State = value
                ShowState()
            End Set
        End Property

        Private Sub ShowState()
            m_StepLabel.Text = m_State & " / " & m_Steps
            BackButton.Enabled = m_State > 0
            NextButton.Enabled = True
            CancelButton.Enabled = m_State > 0
        End Sub

        Private Sub Button_Click(ByVal sender As Object, ByVal e As EventArgs)
            If sender Is BackButton Then
                State = Math.Max(0, m_State - 1)
            ElseIf sender Is NextButton Then
                State = If(m_State >= m_Steps, 0, m_State + 1)
            Else
                State = 0
            End If
            RaiseEvent StateChanged(DirectCast(sender, CJaldetoButton), m_State)
        End Sub
    End Class

End Namespace

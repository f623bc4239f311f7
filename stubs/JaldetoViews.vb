' Stand-ins for the DTM framework's measured-value view (JALDETO.Methods.CMeasurementValue) and
' trend view (JALDETO.TrendViewer.CTrendViewer): plain views of the arguments they are given.
Imports IKS.DTM.PrivateFunctions

Namespace JALDETO.Methods

    ''' <summary>Shows each argument's name and value and follows UpdateDataToExternalControl.</summary>
    Public Class CMeasurementValue
        Inherits UserControl

        Protected ReadOnly Grid As New ListView With {.View = View.Details, .Dock = DockStyle.Fill, .FullRowSelect = True}
        Private m_Args() As IFunctionArgument
        ''' <summary>Shows the arguments' current values, which the device's answers change.</summary>
        Private WithEvents m_Refresh As New Timer With {.Interval = 500, .Enabled = True}

        Public Event updateDataEvent As UpdateDataEventHandler

        Public Sub New(ByVal a_args() As IFunctionArgument, ByVal a_env As IAppEnvironment)
            m_Args = a_args
            Size = New Size(600, 400)
            Grid.Columns.Add("Name", 200)
            Grid.Columns.Add("Value", 150)
            Controls.Add(Grid)
            ShowValues()
        End Sub

        ''' <summary>The arguments shown now.</summary>
        Public ReadOnly Property Arguments() As IFunctionArgument()
            Get
                Return m_Args
            End Get
        End Property

        Protected Overridable Sub ShowValues()
            Grid.Items.Clear()
            For Each arg As IFunctionArgument In m_Args
                If arg Is Nothing Then Continue For
                Grid.Items.Add(New ListViewItem(New String() {If(arg.Name <> "", arg.Name, arg.ID), arg.Value}))
            Next
        End Sub

        Private Sub m_Refresh_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles m_Refresh.Tick
            Dim row As Integer = 0
            For Each arg As IFunctionArgument In m_Args
                If arg Is Nothing Then Continue For
                If row < Grid.Items.Count AndAlso Grid.Items(row).SubItems(1).Text <> arg.Value Then Grid.Items(row).SubItems(1).Text = arg.Value
                row += 1
            Next
        End Sub

        Public Sub UpdateDataToExternalControl(ByVal a_parameters() As IFunctionArgument, ByVal a_env As IAppEnvironment)
            m_Args = a_parameters
            ShowValues()
        End Sub

        Public Sub UpdateDataFromExternalControl(ByVal a_parameters() As IFunctionArgument, ByVal a_env As IAppEnvironment)
        End Sub

        Public Sub SetLanguage(ByVal a_strLanguage As String)
        End Sub

        Public Function Close() As Boolean
            m_Refresh.Stop()
            Return True
        End Function

        Protected Sub RaiseUpdateDataEvent()
            RaiseEvent updateDataEvent(Me, EventArgs.Empty)
        End Sub
    End Class

End Namespace

Namespace JALDETO.TrendViewer

    ''' <summary>Like the measured-value view, with one more column for each update's values.</summary>
    Public Class CTrendViewer
        Inherits Methods.CMeasurementValue

        Private m_History As List(Of String())

        Public Sub New(ByVal a_args() As IFunctionArgument, ByVal a_env As IAppEnvironment)
            MyBase.New(a_args, a_env)
        End Sub

        ''' <summary>The values of every update so far, one array an update.</summary>
        Public ReadOnly Property History() As List(Of String())
            Get
                Return m_History
            End Get
        End Property

        Protected Overrides Sub ShowValues()
            If Arguments Is Nothing Then Exit Sub
            ' The base constructor calls this before this class's fields are set.
            If m_History Is Nothing Then m_History = New List(Of String())
            m_History.Add(Array.ConvertAll(Arguments, Function(a) If(a Is Nothing, "", a.Value)))
            MyBase.ShowValues()
            For i As Integer = 1 To m_History.Count - 1
                If Grid.Columns.Count < m_History.Count + 1 Then Grid.Columns.Add("#" & i, 80)
            Next
            Dim row As Integer = 0
            For index As Integer = 0 To Arguments.Length - 1
                If Arguments(index) Is Nothing Then Continue For
                For Each values As String() In m_History.GetRange(0, m_History.Count - 1)
                    Grid.Items(row).SubItems.Add(If(index < values.Length, values(index), ""))
                Next
                row += 1
            Next
        End Sub
    End Class

End Namespace

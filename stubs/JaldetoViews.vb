' Stand-ins for the DTM framework's measured-value view (JALDETO.Methods.CMeasurementValue) and
' trend view (JALDETO.TrendViewer.CTrendViewer): plain views of the arguments they are given that
' read the arguments' items from the device, once when created and again after each complete round.
Imports System.Threading
Imports IKS.DTM.PrivateFunctions

Namespace JALDETO.Methods

    ''' <summary>
    ''' Shows each argument's name and value and follows UpdateDataToExternalControl. With the
    ''' environment's Communication it reads each argument's CommunicationItem when created and, about
    ''' once a second, again when every answer of the last round is in, until Close; an answer goes
    ''' into the arguments with that item, an error answer leaves them as they were.
    ''' </summary>
    Public Class CMeasurementValue
        Inherits UserControl

        Protected ReadOnly Grid As New ListView With {.View = View.Details, .Dock = DockStyle.Fill, .FullRowSelect = True}
        Private m_Args() As IFunctionArgument
        ''' <summary>Shows the arguments' current values and starts the next round of reads.</summary>
        Private WithEvents m_Refresh As New Windows.Forms.Timer With {.Interval = 1000, .Enabled = True}
        Private m_Communication As ICommunication
        ''' <summary>The items of this round still waiting for their answer; used on the UI thread only.</summary>
        Private ReadOnly m_Pending As New List(Of String)
        Private ReadOnly m_UIContext As SynchronizationContext = If(SynchronizationContext.Current, New WindowsFormsSynchronizationContext())

        Public Event updateDataEvent As UpdateDataEventHandler

        Public Sub New(ByVal a_args() As IFunctionArgument, ByVal a_env As IAppEnvironment)
            m_Args = a_args
            Size = New Size(600, 400)
            Grid.Columns.Add("Name", 200)
            Grid.Columns.Add("Value", 150)
            Controls.Add(Grid)
            ShowValues()
            m_Communication = a_env.Communication
            If m_Communication Is Nothing Then Exit Sub
            AddHandler m_Communication.ReadAsyncEvent, AddressOf OnReadAsyncEvent
            AddHandler m_Communication.ErrorAsyncEvent, AddressOf OnErrorAsyncEvent
            StartRound()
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

        Private Sub ShowCurrentValues()
            Dim row As Integer = 0
            For Each arg As IFunctionArgument In m_Args
                If arg Is Nothing Then Continue For
                If row < Grid.Items.Count AndAlso Grid.Items(row).SubItems(1).Text <> arg.Value Then Grid.Items(row).SubItems(1).Text = arg.Value
                row += 1
            Next
        End Sub

        ''' <summary>A view taken out of its panel starts no more rounds.</summary>
        Private Sub m_Refresh_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles m_Refresh.Tick
            ShowCurrentValues()
            If m_Communication IsNot Nothing AndAlso m_Pending.Count = 0 AndAlso Parent IsNot Nothing Then StartRound()
        End Sub

        ''' <summary>Reads each item of the arguments once.</summary>
        Private Sub StartRound()
            For Each arg As IFunctionArgument In m_Args
                If arg Is Nothing OrElse arg.CommunicationItem = "" OrElse m_Pending.Contains(arg.CommunicationItem) Then Continue For
                m_Pending.Add(arg.CommunicationItem)
                m_Communication.readAsync(arg.CommunicationItem)
            Next
        End Sub

        Private Sub OnReadAsyncEvent(ByVal a_args As IReadItemEventArgs)
            m_UIContext.Post(Sub(state) Answered(a_args.Item, a_args.Value), Nothing)
        End Sub

        Private Sub OnErrorAsyncEvent(ByVal a_args As ICommunicationItemEventArgs)
            m_UIContext.Post(Sub(state) Answered(a_args.Item, Nothing), Nothing)
        End Sub

        ''' <summary>Takes the answer to one of this round's reads; Nothing for an error answer.</summary>
        Private Sub Answered(ByVal a_item As String, ByVal a_value As String)
            If Not m_Pending.Remove(a_item) Then Exit Sub
            If a_value IsNot Nothing Then
                For Each arg As IFunctionArgument In m_Args
                    If arg IsNot Nothing AndAlso arg.CommunicationItem = a_item Then arg.Value = a_value
                Next
                ShowCurrentValues()
            End If
            If m_Pending.Count = 0 Then RoundComplete()
        End Sub

        ''' <summary>Called when every answer of a round is in.</summary>
        Protected Overridable Sub RoundComplete()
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
            m_Pending.Clear()
            If m_Communication IsNot Nothing Then
                RemoveHandler m_Communication.ReadAsyncEvent, AddressOf OnReadAsyncEvent
                RemoveHandler m_Communication.ErrorAsyncEvent, AddressOf OnErrorAsyncEvent
                m_Communication = Nothing
            End If
            Return True
        End Function

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then Close()
            MyBase.Dispose(disposing)
        End Sub

        Protected Sub RaiseUpdateDataEvent()
            RaiseEvent updateDataEvent(Me, EventArgs.Empty)
        End Sub
    End Class

End Namespace

Namespace JALDETO.TrendViewer

    ''' <summary>Like the measured-value view, with one more column for each update's and each complete round's values.</summary>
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

        Protected Overrides Sub RoundComplete()
            ShowValues()
        End Sub

        Protected Overrides Sub ShowValues()
            If Arguments Is Nothing Then Exit Sub
            ' The base constructor calls this before this class's fields are set.
            If m_History Is Nothing Then m_History = New List(Of String())
            m_History.Add(Array.ConvertAll(Arguments, Function(a) If(a Is Nothing, "", a.Value)))
            MyBase.ShowValues()
            While Grid.Columns.Count < m_History.Count + 1
                Grid.Columns.Add("#" & (Grid.Columns.Count - 1), 80)
            End While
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

' Stand-in for ComponentOne's date editor (C1.Win.C1Input.C1DateEdit): a text box that holds a
' date and shows it in its CustomFormat; an entry that is no date in that format is put back to
' the last valid date when it is left.
Imports System.Globalization

Namespace C1.Win.C1Input

    Public Enum FormatTypeEnum
        DefaultFormat
        CustomFormat
    End Enum

    <Flags()> Public Enum DropDownControlButtonFlags
        None = 0
        DropDown = 1
    End Enum

    Public Class C1DateEdit
        Inherits TextBox
        Implements ComponentModel.ISupportInitialize

        Private m_Value As Date = Date.Today
        Private m_CustomFormat As String = "yyyy-MM-dd HH:mm"

        Public Property FormatType() As FormatTypeEnum = FormatTypeEnum.CustomFormat
        Public Property VisibleButtons() As DropDownControlButtonFlags

        Public Sub BeginInit() Implements ComponentModel.ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ComponentModel.ISupportInitialize.EndInit
        End Sub

        Public Property CustomFormat() As String
            Get
                Return m_CustomFormat
            End Get
            Set(ByVal value As String)
                m_CustomFormat = value
                Text = m_Value.ToString(m_CustomFormat, CultureInfo.InvariantCulture)
            End Set
        End Property

        ''' <summary>
        ''' The date; set from a Date or from a text in CustomFormat. A text that is no date in that
        ''' format leaves the value as it was.
        ''' </summary>
        Public Property Value() As Object
            Get
                Dim typed As Date
                If Date.TryParseExact(Text, m_CustomFormat, CultureInfo.InvariantCulture, DateTimeStyles.None, typed) Then m_Value = typed
                Return m_Value
            End Get
            Set(ByVal value As Object)
                If TypeOf value Is Date Then
                    m_Value = CDate(value)
                Else
                    Dim parsed As Date
                    If Not Date.TryParseExact(Convert.ToString(value), m_CustomFormat, CultureInfo.InvariantCulture, DateTimeStyles.None, parsed) Then Exit Property
                    m_Value = parsed
                End If
                Text = m_Value.ToString(m_CustomFormat, CultureInfo.InvariantCulture)
            End Set
        End Property

        ''' <summary>Leaves the text as the date it holds in CustomFormat, the last valid one when the entry is none.</summary>
        Protected Overrides Sub OnLeave(ByVal e As EventArgs)
            Text = CDate(Value).ToString(m_CustomFormat, CultureInfo.InvariantCulture)
            MyBase.OnLeave(e)
        End Sub
    End Class

End Namespace

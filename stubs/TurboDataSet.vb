' Stand-in for IXRIRIO.TurboDataSet: an XML data set read into System.Data's DataSet.
Imports System.Data

Namespace IXRIRIO.TurboDataSet

    Public Class CTurboDataSet
        Private ReadOnly m_DataSet As New DataSet

        Public Sub readXml(ByVal a_path As String)
            m_DataSet.ReadXml(a_path)
        End Sub

        ''' <summary>The named table; Nothing when the set holds none of that name.</summary>
        Public Function getTable(ByVal a_name As String) As CTurboDataTable
            If Not m_DataSet.Tables.Contains(a_name) Then Return Nothing
            Return New CTurboDataTable(m_DataSet.Tables(a_name))
        End Function
    End Class

    Public Class CTurboDataTable
        Private ReadOnly m_Table As DataTable

        Friend Sub New(ByVal a_table As DataTable)
            m_Table = a_table
        End Sub

        Public Function getRowCount() As Integer
            Return m_Table.Rows.Count
        End Function

        ''' <summary>The column's index, or -1.</summary>
        Public Function indexOfColumn(ByVal a_name As String) As Integer
            Return m_Table.Columns.IndexOf(a_name)
        End Function

        Public Function getItem(ByVal a_column As Integer, ByVal a_row As Integer) As String
            Return Convert.ToString(m_Table.Rows(a_row)(a_column))
        End Function
    End Class

End Namespace

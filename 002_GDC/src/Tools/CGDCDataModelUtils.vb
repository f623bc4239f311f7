' Supplies shared helper routines that take an array of function arguments and an application
' environment. Two of them load the DTM data model XML, look up a dependency table named by
' argument 1, and find the first row whose Value column equals argument 0. The index of that row
' decides which trailing argument takes part in the copy. Failures are reported through the
' environment's message box and turned into a False or empty result, not rethrown. The remaining
' helpers clear a parameter flag, space out a hex string for display, and test for a leap year.
Option Explicit On

Imports System.IO
Imports System.Windows.Forms
Imports JALDETO.GUI
Imports IXRIRIO.TurboDataSet
Imports IKS.DTM.PrivateFunctions


Namespace Tools

Public Class CGDCDataModelUtils

    ''' <summary>
    ''' This function copies the content of a parameter into a dependent parameter found in the DTM data model file
    ''' </summary>
    Public Shared Function CopyDependentValue(ByVal a_args() As IFunctionArgument, ByVal a_env As IAppEnvironment) As Boolean

        Dim i As Integer
        Dim strPathToModelFile As String
        Dim objDataModel As CTurboDataSet
        Dim numDependencyTableRows As Integer
        Dim objDependencyMapTable As CTurboDataTable
        Dim idx As Integer

        Try
            objDataModel = New CTurboDataSet
            ' The model file is read again on every call. It is looked for first in XMLData under
            ' the application path, then in XMLData of the parent folder. If neither exists, the
            ' user is warned and False is returned.
            strPathToModelFile = a_env.AppPath & "\XMLData\DTMDataModel.xml"
            If System.IO.File.Exists(strPathToModelFile) Then
                objDataModel.readXml(strPathToModelFile)
            Else
                strPathToModelFile = a_env.AppPath & "\..\XMLData\DTMDataModel.xml"
                If System.IO.File.Exists(strPathToModelFile) Then
                    objDataModel.readXml(strPathToModelFile)
                Else
                    a_env.ShowMessage("DataModel.xml not found!", "Error in Function GDCLib.Functions.CopyDependentValue", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
                    Return False
                End If
            End If

            ' Argument 1 names the table. Its Value column is compared with argument 0, and only
            ' the first matching row is used.
            objDependencyMapTable = objDataModel.getTable(a_args(1).Value)
            numDependencyTableRows = objDependencyMapTable.getRowCount

            i = objDependencyMapTable.indexOfColumn("Value")
            For idx = 0 To numDependencyTableRows - 1
                If objDependencyMapTable.getItem(i, idx) = a_args(0).Value Then
                    ' a_args(2) contains the ID of the dependent function instance
                    a_args(2).Value = a_args(idx + 3).Value
                    Exit For
                End If
            Next
            Return True
        Catch ex As Exception
            ' GetCurrentMethod supplies the method name for the message. The exception is not
            ' rethrown, so the caller only sees False.
            Dim strName As String = System.Reflection.MethodBase.GetCurrentMethod.Name
            Dim msg As String = "An Exception occured in Function " & strName & _
                                ControlChars.CrLf & "Source:  " & ex.Source & _
                                ControlChars.CrLf & "Message: " & ex.Message
            a_env.ShowMessage(msg, "Exception occured in Function " & strName, MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' This function copies the content of a parameter into a dependent parameter found in the DTM data model file
    ''' </summary>
    Public Shared Function CopyValueToDependentObject(ByVal a_args() As IFunctionArgument, ByVal a_env As IAppEnvironment) As Boolean

        Dim i As Integer
        Dim strPathToModelFile As String
        Dim objDataModel As CTurboDataSet
        Dim numDependencyTableRows As Integer
        Dim objDependencyMapTable As CTurboDataTable
        Dim idx As Integer

        Try
            objDataModel = New CTurboDataSet
            strPathToModelFile = a_env.AppPath & "\XMLData\DTMDataModel.xml"
            If System.IO.File.Exists(strPathToModelFile) Then
                objDataModel.readXml(strPathToModelFile)
            Else
                strPathToModelFile = a_env.AppPath & "\..\XMLData\DTMDataModel.xml"
                If System.IO.File.Exists(strPathToModelFile) Then
                    objDataModel.readXml(strPathToModelFile)
                Else
                    a_env.ShowMessage("DataModel.xml not found!", "Error in Function GDCLib.Functions.CopyDependentValue", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
                    Return False
                End If
            End If

            objDependencyMapTable = objDataModel.getTable(a_args(1).Value)
            numDependencyTableRows = objDependencyMapTable.getRowCount

            i = objDependencyMapTable.indexOfColumn("Value")
            For idx = 0 To numDependencyTableRows - 1
                If objDependencyMapTable.getItem(i, idx) = a_args(0).Value Then
                    ' a_args(2) contains the ID of the dependent function instance
                    a_args(2 + idx + 1).Value = a_args(2).Value
                    Exit For
                End If
            Next
            Return True
        Catch ex As Exception
            Dim strName As String = System.Reflection.MethodBase.GetCurrentMethod.Name
            Dim msg As String = "An Exception occured in Function " & strName & _
                                ControlChars.CrLf & "Source:  " & ex.Source & _
                                ControlChars.CrLf & "Message: " & ex.Message
            a_env.ShowMessage(msg, "Exception occured in Function " & strName, MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' This function resets the Modified Flag.
    ''' </summary>
    Public Shared Function ResetModifiedFlag(ByVal a_args() As IFunctionArgument, ByVal a_env As IAppEnvironment) As String

        Try
            ' And Not clears only the Modified bit and keeps every other flag. The result is an
            ' empty string on both the normal path and the error path.
            If (a_args(0).ParameterFlags And TParameterFlags.Modified) = TParameterFlags.Modified Then
                a_args(0).ParameterFlags = a_args(0).ParameterFlags And Not TParameterFlags.Modified
            End If
            Return ""
        Catch ex As Exception
            Dim strName As String = System.Reflection.MethodBase.GetCurrentMethod.Name
            Dim msg As String = "An Exception occured in Function " & strName & _
                                ControlChars.CrLf & "Source:  " & ex.Source & _
                                ControlChars.CrLf & "Message: " & ex.Message
            a_env.ShowMessage(msg, "Exception occured in Function " & strName, MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
            Return ""
        End Try
    End Function

    '''<summary>Returns the ByteArray as an HexString for Display.</summary>
    Public Shared Function ByteArrayToHexString(ByVal a_args() As IFunctionArgument, ByVal a_env As IAppEnvironment) As String
        'parameter 0 : Show CRC ==> input 0= not show; 1= show
        'parameter 1 : hex string, grouped in blocks of 4 characters
        If a_args(0).IntValue = 0 Then Return ""

        ' The show check runs before this Try, so an exception while reading argument 0 reaches
        ' the caller; failures inside the Try give an empty string without a message.
        Try
            Dim hexString As String = a_args(1).Value
            Dim insertPosition As Integer = 0
            ' A space goes after every fourth character while more than four remain, and
            ' insertPosition then steps over the inserted space. So "12345678" becomes "1234
            ' 5678", "123456789" becomes "1234 5678 9", and a string of four or fewer characters
            ' comes back unchanged.
            Do While hexString.Length - insertPosition > 4
                insertPosition += 4
                hexString = hexString.Insert(insertPosition, " ")
                insertPosition += 1
            Loop
            Return hexString
        Catch ex As Exception
            Return ""
        End Try

    End Function

    Public Shared Function leap_year(ByVal Jahreszahl As Integer) As Boolean
        ' And binds tighter than Or. A year is therefore leap when it divides by 4 but not by 100,
        ' or when it divides by 400. For example, 8 and 400 give True, while 100 and 7 give False.
        If ((Jahreszahl Mod 4 = 0) And (Jahreszahl Mod 100 <> 0) Or (Jahreszahl Mod 400 = 0)) Then
            Return True
        Else
            Return False
        End If
    End Function
End Class
End Namespace

' Provides shared check routines that take an argument array and an application environment. A
' check that rejects an action shows a message and returns False. Message texts come from a
' translator built afresh in each routine that needs one; it loads the library dictionary for the
' current language. Several checks act only while the current action is online verification. The
' largest routine reads a marker-delimited argument list and tests each parameter's dependency
' rows against selector arguments. It then shows or hides the parameter through its Visible tree
' flag, and ArgIndex locates the markers it needs.
Option Explicit On

Imports System.Windows.Forms
Imports JALDETO.GUI
Imports IXRIRIO.TurboDataSet
Imports IKS.DTM.PrivateFunctions
Imports System.Reflection

Namespace Tools

Public Class CValidation

    Private Const SELECTOR_ID As Integer = 0
    Private Const SELECTOR_VALUE As Integer = 1

    ''' <summary>
    ''' Argument 0's DefaultValue acts as the lowest accepted value: a default of 7 with a value of
    ''' 5 is rejected, while a default of 5 with a value of 7 passes. There is no Try, so a value
    ''' that CInt cannot convert raises to the caller.
    ''' </summary>
    Public Shared Function IsCorrectHARTRevision(ByVal a_args() As IFunctionArgument, ByVal a_env As IAppEnvironment) As Boolean
        'Device type check (Check if current GDC is compatible with the loaded revision)
        If (CInt(a_args(0).DefaultValue) > CInt(a_args(0).Value)) Then
            Dim translator As New CJaldetoPrivateGUITranslator(a_env)
            translator.AddDictionaryFile(CLibTypes.GDC_LIB_DICTIONARY_FILE_NAME)
            translator.RunTranslation(a_env.Language)
            a_env.ShowMessage(translator.GetEntry("MSG_InvalidDeviceType"), translator.GetEntry("CAP_InvalidDeviceType"), MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' This function validates the C-Number of a HART-Device
    ''' </summary>
    Public Shared Function ValidateCNumber(ByVal a_args() As IFunctionArgument, ByVal a_env As IAppEnvironment) As Boolean

        Try
            Dim Translator As New CJaldetoPrivateGUITranslator(a_env, CLibTypes.GDC_LIB_DICTIONARY_FILE_NAME, False)
            Translator.RunTranslation(a_env.Language)
            ' During online verification, the two values must match as strings. In any other
            ' action, argument 0 is copied into argument 1 and the check passes, so the two agree
            ' afterwards.
            If a_env.CurrentAction = TCurrentAction.VerifyOnline Then
                If a_args(0).Value <> a_args(1).Value Then
                    a_env.ShowMessage(Translator.GetEntry("MSG_InvalidDeviceType"), Translator.GetEntry("CAP_InvalidDeviceType"), MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
                    Return False
                Else
                    Return True
                End If
            Else
                a_args(1).Value = a_args(0).Value
                Return True
            End If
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
    ''' This functions validates a parameter like ATC716 does it, when parameter state configurations don't make it...
    ''' </summary>
    Public Shared Function GDCParameterValidation(ByVal a_args() As IFunctionArgument, ByVal a_env As IAppEnvironment) As Boolean

        ' Expected argument layout: SELECTOR_START, the selector arguments, SELECTOR_END, then
        ' PARAMETER_START. Each group after that is a parameter argument followed by dependency
        ' arguments with an empty ID and a Value of the form "selectorID;v1,v2,...". The list ends
        ' with an argument whose Value is PARAMETER_END. A parameter stays visible only if every
        ' dependency whose selector exists lists that selector's IntValue.
        Dim IsParameterInValidState As Boolean, ParameterIndex As Integer
        Dim ParameterDependencies As String(), ActualValueList As String()
        Dim ParameterDependencyValueIndex As Integer
        Dim Selector_Args As New Collection
        Dim IsSelectorAlreadyFound As Boolean, CurrentFunctionArgument As IFunctionArgument
        Dim Translator As New CJaldetoPrivateGUITranslator(a_env, CLibTypes.GDC_LIB_DICTIONARY_FILE_NAME, False)

        Translator.RunTranslation(a_env.Language)
        ' ArgIndex returns 0 for a missing marker, so with neither selector marker present the
        ' range runs from 1 to -1 and no selectors are collected. The translator setup and this
        ' loop sit outside the Try, so their exceptions reach the caller.
        For ParameterIndex = ArgIndex(a_args, "SELECTOR_START") + 1 To ArgIndex(a_args, "SELECTOR_END") - 1
            Selector_Args.Add(a_args(ParameterIndex))
        Next
        Try
            ParameterIndex = ArgIndex(a_args, "PARAMETER_START") + 1
            ' Each pass handles one parameter group. tmpParamenterIndex keeps the parameter's
            ' position while ParameterIndex walks its dependency rows. Running past the end of the
            ' array raises an exception, which ends in a message and False.
            Do While a_args(ParameterIndex).Value <> "PARAMETER_END"
                ' Reset parameter item state configuration
                IsParameterInValidState = True
                Dim tmpParamenterIndex As Integer = ParameterIndex
                ParameterIndex += 1
                Try
                    ' A dependency row is recognised by its empty ID, and the first row with a
                    ' non-empty ID starts the next group. Both Compare calls are always evaluated,
                    ' because And does not short-circuit.
                    Do While string.Compare(a_args(ParameterIndex).ID,"")=0  And string.Compare(a_args(ParameterIndex).Value,"PARAMETER_END") <>0
                        ' Element 0 is the selector ID and element 1 the list of accepted values.
                        ' A row without a semicolon throws on element 1, and the function then
                        ' returns False after a message.
                        ParameterDependencies = a_args(ParameterIndex).Value.Split(";"c)
                        ActualValueList = ParameterDependencies(1).Split(","c)

                        ' ******************************************************************************************
                        ' *** Check condition if dependency is required
                        ' ******************************************************************************************
                        IsSelectorAlreadyFound = False
                        ' Only the first selector with a matching ID is used, and CInt throws on a
                        ' non-numeric listed value. For example, row "MODE;1,3" with selector MODE
                        ' at IntValue 3 keeps the parameter valid, while IntValue 2 makes it
                        ' invalid.
                        For Each CurrentFunctionArgument In Selector_Args
                            If CurrentFunctionArgument.ID = ParameterDependencies(0) Then
                                ' ---------------------------------------------------------------------------------------
                                ' --- One of the dependency condition has to be fit!
                                ' ---------------------------------------------------------------------------------------
                                Dim isDependentValueFound As Boolean = False
                                For ParameterDependencyValueIndex = 0 To ActualValueList.Length - 1
                                    If (CurrentFunctionArgument.IntValue = CInt(ActualValueList(ParameterDependencyValueIndex))) Then
                                        isDependentValueFound = True
                                        Exit For
                                    End If
                                Next
                                ' Validity is ANDed across rows, so once any row fails, the
                                ' parameter stays invalid whatever the later rows hold.
                                IsParameterInValidState = IsParameterInValidState And isDependentValueFound
                                ParameterIndex += 1
                                IsSelectorAlreadyFound = True
                                Exit For
                            End If
                        Next
                        ' An unknown selector ID consumes its row and shows a message but leaves
                        ' validity unchanged, so that dependency is not counted against the
                        ' parameter.
                        If Not IsSelectorAlreadyFound Then
                            ParameterIndex += 1
                            a_env.ShowMessage(string.Format(Translator.GetEntry("MSG_SelectorNotFound"),ParameterDependencies(0)), Translator.GetEntry("CAP_DTMMasterDataBaseError"), MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
                        End If
                        Try
                            ' Once the parameter is invalid, the remaining dependency rows of the
                            ' group are skipped without being evaluated. ParameterIndex is left on
                            ' the next parameter or on PARAMETER_END, which also ends the
                            ' enclosing row loop.
                            Do While  string.Compare(a_args(ParameterIndex).ID,"")=0 And string.Compare(a_args(ParameterIndex).Value,"PARAMETER_END") <>0 And Not IsParameterInValidState
                                ParameterIndex += 1
                            Loop
                        Catch ex As Exception
                            Dim strName As String = System.Reflection.MethodBase.GetCurrentMethod.Name
                            Dim msg As String = "Error: Search next parameter from table" & _
                                           ControlChars.CrLf & "Source:  " & ex.Source & _
                                           ControlChars.CrLf & "Message: " & ex.Message
                            a_env.ShowMessage(msg, "Exception occured in Function " & strName, MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
                            Return False
                        End Try
                    Loop
                Catch ex As Exception
                    Dim strName As String = System.Reflection.MethodBase.GetCurrentMethod.Name
                    Dim msg As String = "Error: Test versus single dependency" & _
                                   ControlChars.CrLf & "Source:  " & ex.Source & _
                                   ControlChars.CrLf & "Message: " & ex.Message
                    a_env.ShowMessage(msg, "Exception occured in Function " & strName, MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
                    Return False
                End Try
                ' ******************************************************************************************
                ' *** Select parameters, which meet they condition
                ' ******************************************************************************************
                If IsParameterInValidState Then
                    ' Or sets and And Not clears only the Visible bit of the parameter argument,
                    ' and other tree flags are kept. A group with no dependency rows stays valid
                    ' and is made visible.
                    a_args(tmpParamenterIndex).TreeItemFlags = a_args(tmpParamenterIndex).TreeItemFlags Or TTreeItemFlags.Visible
                Else
                    a_args(tmpParamenterIndex).TreeItemFlags = a_args(tmpParamenterIndex).TreeItemFlags And Not TTreeItemFlags.Visible
                End If
            Loop
            Return True
        Catch ex As Exception
            Dim strName As String = System.Reflection.MethodBase.GetCurrentMethod.Name
            Dim msg As String = "Error: Validate parameter dependencies" & _
                           ControlChars.CrLf & "Source:  " & ex.Source & _
                           ControlChars.CrLf & "Message: " & ex.Message
            a_env.ShowMessage(msg, "An Exception occured in Function gdc.Tools.CValidation.GDCParameterValidation", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Shows the message of argument 1 with the caption of argument 2 and returns False, if argument 0 is empty.
    ''' </summary>
    Public Shared Function FunctionAllowed(ByVal a_args() As IFunctionArgument, ByVal a_env As IAppEnvironment) As Boolean
        Try
            ' VB string equality treats Nothing as equal to String.Empty, so an unset value also
            ' blocks the action. A value made only of spaces does not.
            If a_args(0).Value = String.Empty Then
                a_env.ShowMessage(a_args(1).Value, a_args(2).Value, MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)
                Return False
            End If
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
    ''' Returns True, if argument 0 is 1; otherwise shows the message of argument 1 with the caption of argument 2 and returns False.
    ''' </summary>
    Public Shared Function FunctionAllowed2(ByVal a_args() As IFunctionArgument, ByVal a_env As IAppEnvironment) As Boolean
        Try
            ' Only exactly 1 allows the action. A value of 0, 2 or anything else shows argument 1
            ' as the message text and argument 2 as the caption.
            If a_args(0).IntValue = 1 Then
                Return True
            Else
                a_env.ShowMessage(a_args(1).Value, a_args(2).Value, MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)
                Return False
            End If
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
    ''' Set a concrete flag in an Integer value. (Bit value = 0-31)
    ''' SetFlag("Valval.Value", Bit)
    ''' </summary>
    Public Shared Function SetFlag(ByVal a_args() As IFunctionArgument, ByVal a_env As IAppEnvironment) As Boolean
        ' 2 ^ n is a Double, so bit 3 gives 8 and an IntValue of 5 becomes 13. Bit 31 is the sign
        ' bit, Integer.MinValue. From bit 32 up, CInt throws OverflowException, which is not caught
        ' here. Negative bits round to 0 and set nothing.
        Dim flag As Integer = If(a_args(1).IntValue = 31, Integer.MinValue, CInt(2 ^ a_args(1).IntValue))
        ' Or only adds the bit, so a bit that is already set leaves the value unchanged: bit 0 on
        ' 5 stays 5.
        a_args(0).IntValue = a_args(0).IntValue Or flag
        Return True
    End Function

    ''' <summary>
    ''' Shows a messagebox if the CT is locked and a link could not be open.
    ''' </summary>
    ''' <param name="a_args">Argument 0: device flags; bit 7 (value 128) marks the CT lock</param>
    ''' <returns>False if the CT is locked during online verification, otherwise True</returns>
    Public Shared Function CheckCTProtection(ByVal a_args() As IFunctionArgument, ByVal a_env As IAppEnvironment) As Boolean
        Try
            Dim Translator As New CJaldetoPrivateGUITranslator(a_env, CLibTypes.GDC_LIB_DICTIONARY_FILE_NAME, False)
            Translator.RunTranslation(a_env.Language)
            ' AndAlso reads argument 0 only during online verification, and in any other action
            ' the check passes. For example, 130 has bit 7 set and is rejected, while 127 does not
            ' and passes.
            If a_env.CurrentAction = TCurrentAction.VerifyOnline AndAlso (a_args(0).IntValue And 128) = 128 Then
                a_env.ShowMessage(Translator.GetEntry("MSG_CTLock"), Translator.GetEntry("CAP_CTLock"), MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)
                Return False
            Else
                Return True
            End If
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
    ''' Linear scan comparing each argument's Value with ParamValue, where the first match wins. No
    ''' match returns 0, the same as a match at index 0. Callers add 1, so a missing marker makes
    ''' their scan start at index 1.
    ''' </summary>
    Private Shared Function ArgIndex(ByVal a_args() As IFunctionArgument, ByVal ParamValue As String) As Integer
        For i As Integer = 0 To a_args.Length - 1
            If (a_args(i).Value = ParamValue) Then Return i
        Next
        Return 0
    End Function

End Class
End Namespace

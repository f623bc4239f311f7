' Parses the flat argument list handed to the measured-values screens, where marker strings such
' as SELECTOR_START, MV_START, DEPENDENCY_START, MEAS_VALUE_START and MV_END delimit sections.
' ListAvailable and ArgIndex locate markers by their Value. ValidMeasuredValues uses these markers
' to keep only the measured values whose dependency entries match the current selector values.
' Each kept value contributes eight consecutive arguments, each recorded as a StartArgs with its
' position so callers can refresh it from a later parameter array.
Imports JALDETO.GUI
Imports System.Windows.Forms

Namespace Tools
    Friend Class CGdcMVUtils

#Region "Variables"
        ''' <summary>
        ''' Number of consecutive arguments copied for each measured value that passes its
        ''' dependency check.
        ''' </summary>
        Private Const STRUCT_LENGTH As Integer = 8
        Private Const SELECTOR_ID As Integer = 0
        Private Const SELECTOR_VALUE As Integer = 1
#End Region

#Region "Subs and Functions"
        ''' <summary>
        ''' Pairs an argument with its index in the array it came from; the first entry built by
        ''' ValidMeasuredValues leaves ArgIndex at its default of 0.
        ''' </summary>
        Friend Class StartArgs
            Private m_ValidArg As MIDETRA.DTM.PrivateFunctions.IFunctionArgument
            Private m_Arg_Index As Integer

            Public Property ValidArg() As MIDETRA.DTM.PrivateFunctions.IFunctionArgument
                Set(ByVal Value As MIDETRA.DTM.PrivateFunctions.IFunctionArgument)
                    m_ValidArg = Value
                End Set
                Get
                    Return m_ValidArg
                End Get
            End Property

            Public Property ArgIndex() As Integer
                Set(ByVal Value As Integer)
                    m_Arg_Index = Value
                End Set
                Get
                    Return m_Arg_Index
                End Get
            End Property

        End Class

        ''' <summary>
        ''' Returns a_args(0) first, then eight entries per valid measured value, so the length is
        ''' always 1 plus 8 times the number of kept values. Each section after MV_START is read as
        ''' DEPENDENCY_START, the dependency entries, DEPENDENCY_END, then MEAS_VALUE_START followed
        ''' by the values.
        ''' </summary>
        Friend Shared Function ValidMeasuredValues(ByVal a_args() As MIDETRA.DTM.PrivateFunctions.IFunctionArgument, ByVal a_env As MIDETRA.DTM.PrivateFunctions.IAppEnvironment, ByVal Translator As CJaldetoPrivateGUITranslator) As StartArgs()
            Dim l_args As New Collection
            Dim l_initMVStruct() As StartArgs
            ReDim l_initMVStruct(0)
            l_initMVStruct(0) = New StartArgs
            l_initMVStruct(0).ValidArg = a_args(0)

            If ListAvailable(a_args, "SELECTOR_START") Then
                For I = ArgIndex(a_args, "SELECTOR_START") + 1 To ArgIndex(a_args, "SELECTOR_END") - 1
                    l_args.Add(a_args(I))
                Next
            End If

            ' Starts on the argument after MV_START; the loop below treats it as the
            ' DEPENDENCY_START marker and steps past it.
            Dim l_index As Integer = ArgIndex(a_args, "MV_START") + 1
            While l_index <> ArgIndex(a_args, "MV_END")
                Dim IsValidArg As Boolean = True                                                                            'Boolean to logical evalute if selector is valid
                l_index += 1                                                                                                'Begin with "real" Selector
                While a_args(l_index).Value <> "DEPENDENCY_END"                                                      'As long as DependencySelector is found
                    ' Each dependency entry reads id;values. For example, with "7;1,3" the
                    ' selector with ID 7 passes only if its IntValue is 1 or 3. Text in the value
                    ' list that is not an integer makes CType throw.
                    Dim l_splitted_String() As String = a_args(l_index).Value.Split(";"c)                                       'Split String at ";"
                    Dim l_SelValID() As String = l_splitted_String(1).Split(","c)                                               'Split String with list of Selector Ids in string array
                    Dim Found As Boolean = False                                                                               'Selector found 
                    For Each l_MVSelectors As MIDETRA.DTM.PrivateFunctions.IFunctionArgument In l_args                             'Search through list of received list of selectors
                        If l_MVSelectors.ID = l_splitted_String(0) Then                                                        'Compare selector ids
                            'Read Selector id and value                                                                        'Selector with same id found
                            Dim l_Help As Boolean = False                                                                      'Help to evaluate if Selector Value found
                            For K As Integer = 0 To l_SelValID.Length - 1                                                      'Compare all Selector Ids fromo mapped array 
                                If l_MVSelectors.IntValue = CType(l_SelValID(K), Integer) Then                                 'Search for mapped Value
                                    l_Help = True                                                                              'Mapped value found
                                    Exit For                                                                                   'Exit For loop
                                End If
                            Next                                                                                               'For each fetched Id done
                            ' A single mismatch makes the whole measured value invalid. A
                            ' dependency ID with no matching selector leaves IsValidArg unchanged
                            ' and only shows a message.
                            IsValidArg = IsValidArg And l_Help                                                                 'Valid arg is set to true only if all real Selectors are valid
                            l_index += 1                                                                                       'Next Selector search
                            Found = True                                                                                       'Selector found
                            ' Only the first selector with a matching ID is checked.
                            GoTo End_test                                                                                      'Exit For-Each and start with next selector
                        End If
                    Next
End_test:
                    If Not Found Then                                                                                          'If selector not found
                        l_index += 1                                                                                           'Inkrement index
                        a_env.ShowMessage(String.Format(Translator.GetEntry("MSG_SelectorNotFound"), l_splitted_String(0)), Translator.GetEntry("CAP_DTMMasterDataBaseError"), MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
                    End If
                End While
                ' Invalid values skip the copy and go straight to the next DEPENDENCY_START, so
                ' their arguments are left out of the result.
                If IsValidArg Then                                                                                          'Found and valid, find start
                    While (a_args(l_index).Value <> "MEAS_VALUE_START") And (a_args(l_index).Value <> "MV_END")
                        l_index += 1
                    End While
                    l_index += 1  'First Parameter to read
                    Dim oldLength As Integer
                    If Not l_initMVStruct Is Nothing Then
                        ' l_initMVStruct always holds at least its first entry here, so the new
                        ' upper bound is Length + 7: an array of length 1 grows to 9, and one of
                        ' length 9 grows to 17.
                        oldLength = l_initMVStruct.Length + STRUCT_LENGTH - 1
                    Else
                        oldLength = STRUCT_LENGTH - 1
                    End If
                    ReDim Preserve l_initMVStruct(oldLength)
                    Dim help As Integer
                    For help = 0 To STRUCT_LENGTH - 1
                        ' Positions Length-STRUCT_LENGTH to Length-1 are the slots just added.
                        l_initMVStruct(l_initMVStruct.Length - STRUCT_LENGTH + help) = New StartArgs
                        l_initMVStruct(l_initMVStruct.Length - STRUCT_LENGTH + help).ValidArg = a_args(l_index + help)
                        l_initMVStruct(l_initMVStruct.Length - STRUCT_LENGTH + help).ArgIndex = l_index + help
                    Next
                End If
                ' Stops either on the next DEPENDENCY_START, which the outer loop steps past, or
                ' on MV_END, which ends the outer loop.
                While (a_args(l_index).Value <> "DEPENDENCY_START") And (a_args(l_index).Value <> "MV_END")
                    l_index += 1
                End While
            End While
            Return l_initMVStruct
        End Function

        ''' <summary>
        ''' Returns False when no argument has this Value, because the function ends without
        ''' assigning a result.
        ''' </summary>
        Friend Shared Function ListAvailable(ByVal a_args() As MIDETRA.DTM.PrivateFunctions.IFunctionArgument, ByVal ListName As String) As Boolean
            For I As Integer = 0 To a_args.Length - 1
                If a_args(I).Value = ListName Then
                    Return True
                End If
            Next
        End Function

        ''' <summary>
        ''' Returns the first matching position, or 0 when nothing matches, which is the default of
        ''' an Integer function that ends without a return.
        ''' </summary>
        Friend Shared Function ArgIndex(ByVal a_args() As MIDETRA.DTM.PrivateFunctions.IFunctionArgument, ByVal ArgsVal As String) As Integer
            For I As Integer = 0 To a_args.Length - 1
                If a_args(I).Value = ArgsVal Then
                    Return I
                End If
            Next
        End Function
#End Region
    End Class
End Namespace

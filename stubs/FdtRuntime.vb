' Stand-in for the FDT runtime's registration services (IKS.DTM.FDT.Runtime): keeps the FDT
' catalogue of registered DTM types with their protocol, as a frame's installer fills it.
Namespace IKS.DTM.FDT.Runtime

    Public Class CRTRegisterServices

        Public Enum RTCommProtocolId
            crtProtocolHART = 1
            crtProtocolProfibusDP = 2
            crtProtocolFF = 3
        End Enum

        Private Shared ReadOnly m_Catalogue As New SortedDictionary(Of String, RTCommProtocolId)

        Public Shared Sub Register(ByVal a_type As Type, ByVal a_protocol As RTCommProtocolId)
            SyncLock m_Catalogue
                m_Catalogue(a_type.FullName) = a_protocol
            End SyncLock
        End Sub

        Public Shared Sub Unregister(ByVal a_type As Type)
            SyncLock m_Catalogue
                m_Catalogue.Remove(a_type.FullName)
            End SyncLock
        End Sub

        ''' <summary>The catalogue as the frame shows it: type name and protocol.</summary>
        Public Shared Function Catalogue() As KeyValuePair(Of String, RTCommProtocolId)()
            SyncLock m_Catalogue
                Return New List(Of KeyValuePair(Of String, RTCommProtocolId))(m_Catalogue).ToArray()
            End SyncLock
        End Function
    End Class

End Namespace

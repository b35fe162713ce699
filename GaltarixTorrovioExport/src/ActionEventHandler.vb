Imports Galtarix.ReleaseLib
Imports Galtarix.TAPCommon.TAPLib

''' <summary>
''' Answers the host's action events on the batch class. A deleted index field marks the setup as
''' changed, so that the next setup dialog opens dirty.
''' </summary>
Public Class ActionEventHandler

    Public Property IndexDeleteDirty() As Boolean

    Public Function ActionEvent(ByVal setupData As IReleaseSetupDataNet, ByRef actionId As KfxActionValue, ByRef data1 As String, ByRef data2 As String) As KfxReturnValue
        If actionId = KfxActionValue.KFX_REL_INDEXFIELD_DELETE Then
            IndexDeleteDirty = True
        End If
        Return KfxReturnValue.KFX_SUCCESS
    End Function

End Class

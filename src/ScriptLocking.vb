''' <summary>
''' Holds shared lock objects and two global on/off flags that are read through properties. Each
''' property returns its Friend backing field while holding a SyncLock on that field's own lock
''' object, so code in the same assembly that writes a flag should lock the same object.
''' </summary>
Public Class ScriptLocking

    Public Shared PlayerScriptSync As New Object
    Public Shared ScriptToggleSync As New Object
    Public Shared ConfigFileSync As New Object

    'START GLOBAL SCRIPT TOGGLERS
    Public Shared ReadOnly Property IsAmbientWarActive() As Boolean
        Get
            SyncLock (ToggleSync)
                Return mIsAmbientWarActive
            End SyncLock
        End Get
    End Property
    ''' <summary>
    ''' Lock object for mIsAmbientWarActive, which starts as False.
    ''' </summary>
    Friend Shared ToggleSync As New Object
    Friend Shared mIsAmbientWarActive As Boolean = False

    Public Shared ReadOnly Property IsLightWeightDisposeThug() As Boolean
        Get
            SyncLock (mIsLightWeightDisposeThugSync)
                Return mIsLightWeightDisposeThug
            End SyncLock
        End Get
    End Property
    'END GLOBAL SCRIPT TOGGLERS

    Friend Shared mIsLightWeightDisposeThugSync As New Object
    Friend Shared mIsLightWeightDisposeThug As Boolean = False

    Friend Shared ThugOnce As Boolean = False
    Friend Shared PlayerOnce As Boolean = False
    Friend Shared TogOnce As Boolean = False

End Class

' Event data for install progress that pairs the update currently being handled with its index;
' both values are writable after construction.
Imports Braretix.SmartInstall.Shared
Imports Braretix.SmartInstall.Shared.Updates

Public Class InstallProgressEventArgs
    Inherits EventArgs

    Private _CurrentUpdate As UpdateBase
    Private _CurrentIndex As Integer

    ''' <summary>
    ''' Assigns through the property setters rather than the fields, so any logic later added to a
    ''' setter also runs here.
    ''' </summary>
    Public Sub New(CurrentUpdate As UpdateBase, CurrentIndex As Integer)
        Me.CurrentUpdate = CurrentUpdate
        Me.CurrentIndex = CurrentIndex
    End Sub


    Public Property CurrentUpdate() As UpdateBase
        Get
            Return Me._CurrentUpdate
        End Get
        Set(value As UpdateBase)
            Me._CurrentUpdate = value
        End Set
    End Property

    ''' <summary>
    ''' No range check is made, so any integer is stored as given.
    ''' </summary>
    Public Property CurrentIndex() As Integer
        Get
            Return Me._CurrentIndex
        End Get
        Set(value As Integer)
            Me._CurrentIndex = value
        End Set
    End Property


End Class

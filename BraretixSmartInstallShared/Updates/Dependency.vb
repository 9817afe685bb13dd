' Pairs an update with a DependencyType. The target update is fixed at construction, while the
' type stays writable afterwards.
Namespace Updates

    Public Class Dependency

#Region "Constructors"

        Public Sub New(update As UpdateBase)
            ' Without an explicit type, the dependency combines the Optional and InstalledAfter
            ' flags with a bitwise Or.
            Me.New(update, DependencyType.Optional Or DependencyType.InstalledAfter)
        End Sub

        Public Sub New(update As UpdateBase, type As DependencyType)
            Me.m_Update = update
            Me.m_Type = type
        End Sub

#End Region

#Region "Properties"

        Private m_Update As UpdateBase
        Public ReadOnly Property Update As UpdateBase
            Get
                Return m_Update
            End Get
        End Property

        Private m_Type As DependencyType
        Public Property Type As DependencyType
            Get
                Return Me.m_Type
            End Get
            Set(value As DependencyType)
                Me.m_Type = value
            End Set
        End Property

#End Region

    End Class

End Namespace

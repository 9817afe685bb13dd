' Carries the UpdateGroup given to the constructor as a read-only event payload.
Namespace Updates

    Public Class GroupEventArgs

        Public Sub New(group As UpdateGroup)
            m_Group = group
        End Sub

        Private m_Group As UpdateGroup
        Public ReadOnly Property Group As UpdateGroup
            Get
                Return m_Group
            End Get
        End Property

    End Class

End Namespace

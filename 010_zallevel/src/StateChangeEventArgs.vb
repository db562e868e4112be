''' <summary>
''' Event data for a change between two ClinicalUIInteractionManager.States values. The constructor
''' takes the new state first and the old state second, so swapping the arguments reverses the
''' reported transition without any error. Both values keep public setters, so any holder of the
''' object can change either one after it is built.
''' </summary>
Public Class StateChangeEventArgs : Inherits EventArgs
    Private m_NewState As ClinicalUIInteractionManager.States
    Private m_OldState As ClinicalUIInteractionManager.States

    Public Property NewState() As ClinicalUIInteractionManager.States
        Get
            Return Me.m_NewState
        End Get
        Set(ByVal value As ClinicalUIInteractionManager.States)
            Me.m_NewState = value
        End Set
    End Property
    Public Property OldState() As ClinicalUIInteractionManager.States
        Get
            Return Me.m_OldState
        End Get
        Set(ByVal value As ClinicalUIInteractionManager.States)
            Me.m_OldState = value
        End Set
    End Property

    Public Sub New(ByVal _newState As ClinicalUIInteractionManager.States, ByVal _oldState As ClinicalUIInteractionManager.States)
        Me.NewState = _newState
        Me.OldState = _oldState
    End Sub

End Class

' Holds three integer values for the ValidateSample view, which receives this model through a
' container lookup in its constructor. The setters only store the value and raise no change
' notification, so a bound view does not learn of changes made from code.
Imports TORRANOR.Framework.Core
Imports ISH.BLL

Public Class ValidateSampleViewModel
    Inherits ViewModelBase

#Region "Properties"


    Private m_Text1 As Integer


    Public Property Text1 As Integer
        Get
            Return Me.m_Text1
        End Get
        Set(value As Integer)
            Me.m_Text1 = value
        End Set
    End Property

    Private m_Text2 As Integer


    Public Property Text2 As Integer
        Get
            Return Me.m_Text2
        End Get
        Set(value As Integer)
            Me.m_Text2 = value
        End Set
    End Property

    Private m_Text3 As Integer


    Public Property Text3 As Integer
        Get
            Return Me.m_Text3
        End Get
        Set(value As Integer)
            Me.m_Text3 = value
        End Set
    End Property

#End Region

#Region "Constructor"

    Public Sub New()
    End Sub

#End Region

End Class

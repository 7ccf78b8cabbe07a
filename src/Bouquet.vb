' Holds a bouquet's name, reference, selection flag and Channel list; the constructor sets up that
' list so bound controls may add channels but not remove or edit them.
Imports System.ComponentModel
Public Class Bouquet
    Private mName As String
    Private mReference As String
    Private mSelected As Boolean
    Private WithEvents mChannels As BindingList(Of Channel)
#Region "Properties"
    Public Property Name() As String
        Get
            Return mName
        End Get
        Set(ByVal value As String)
            mName = value
        End Set
    End Property
    Public Property Reference() As String
        Get
            Return mReference
        End Get
        Set(ByVal value As String)
            mReference = value
        End Set
    End Property
    Public Property Selected() As Boolean
        Get
            Return mSelected
        End Get
        Set(ByVal value As Boolean)
            mSelected = value
        End Set
    End Property
    Public Property Channels() As BindingList(Of Channel)
        Get
            Return mChannels
        End Get
        Set(ByVal value As BindingList(Of Channel))
            ' Replaces the list outright, so a list supplied here keeps its own settings rather
            ' than those the constructor applies.
            mChannels = value
        End Set
    End Property
#End Region
#Region "Functions"
    Public Sub New()
        mChannels = New BindingList(Of Channel)
        mChannels.AllowNew = True
        mChannels.AllowRemove = False
        ' With this off, the list raises no ListChanged events, so bound views are not told when
        ' it changes.
        mChannels.RaiseListChangedEvents = False
        mChannels.AllowEdit = False
    End Sub
#End Region
End Class

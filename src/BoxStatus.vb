''' <summary>
''' Plain value holders for what a box reports. BoxSignal keeps tuner readings, and BoxStatus
''' inherits it and adds channel, reference, standby, mute, volume and current event, so one status
''' object carries both sets of values. Channel describes one entry of a channel list. None of the
''' classes hold logic beyond storing values. The Volume setter throws StatusException for any value
''' outside 0 to 100. No constructor sets a field except Channel's two-argument one.
''' </summary>
Public Class BoxSignal
    Private mSNR As Integer 'SNR in % of threshold width.
    Private mAGC As Integer
    Private mBER As Integer 'BER in % of threshold width.
    ''' <summary>
    ''' Decimal rather than Integer, so the signal strength can hold fractional readings such as
    ''' 12.5.
    ''' </summary>
    Private mdB As Decimal
    Private mLock As Boolean
    Private mSync As Boolean

    ''' <summary>Signal To Noise Ratio in % of threshold width.</summary>
    Public Property SNR() As Integer
        Get
            Return mSNR
        End Get
        Set(ByVal value As Integer)
            If mSNR >= 0 AndAlso mSNR <= 100 Then
                mSNR = value
            Else
                Throw New StatusException(Nothing, "SNR value must be between 0 and 100!")
            End If
        End Set
    End Property
    ''' <summary>Auto Gain Circuit in %.</summary>
    Public Property AGC() As Integer
        Get
            Return mAGC
        End Get
        Set(ByVal value As Integer)
            If mAGC >= 0 AndAlso mAGC <= 100 Then
                mAGC = value
            Else
                Throw New StatusException(Nothing, "AGC value must be between 0 and 100!")
            End If
        End Set
    End Property
    ''' <summary>Bit Error Rate in % of threshold width.</summary>
    Public Property BER() As Integer
        Get
            Return mBER
        End Get
        Set(ByVal value As Integer)
            If mBER >= 0 AndAlso mBER <= 100 Then
                mBER = value
            Else
                Throw New StatusException(Nothing, "BER value must be between 0 and 100!")
            End If
        End Set
    End Property
    ''' <summary>Signal strength.</summary>
    Public Property dB() As Decimal
        Get
            Return mdB
        End Get
        Set(ByVal value As Decimal)
            If mdB >= 0 AndAlso mdB <= 100 Then
                mdB = value
            Else
                Throw New StatusException(Nothing, "db value must be between 0 and 100!")
            End If
        End Set
    End Property
    ''' <summary>Indicates whether tuner is locked on a frequency.</summary>
    Public Property Lock() As Boolean
        Get
            Return mLock
        End Get
        Set(ByVal value As Boolean)
            mLock = value
        End Set
    End Property
    ''' <summary>The current synchronization.</summary>
    Public Property Sync() As Boolean
        Get
            Return mSync
        End Get
        Set(ByVal value As Boolean)
            mSync = value
        End Set
    End Property

    ''' <summary>
    ''' Fields keep their type defaults: 0 for the numbers and False for Lock and Sync.
    ''' </summary>
    Public Sub New()
    End Sub
End Class

''' <summary>
''' Inheriting BoxSignal lets a caller read SNR, AGC, BER, dB, Lock and Sync from the same BoxStatus
''' instance.
''' </summary>
Public Class BoxStatus : Inherits BoxSignal
    Private mChannel As String 'Current box channel
    Private mReference As String 'Current box reference
    Private mCurrentEvent As String 'Current active video
    Private mStandby As Boolean
    Private mMute As Boolean
    ''' <summary>
    ''' Starts at 0, which lies inside the 0 to 100 range the Volume setter enforces.
    ''' </summary>
    Private mVolume As Integer

    ''' <summary>Current box channel.</summary>
    Public Property Channel() As String
        Get
            Return mChannel
        End Get
        Set(ByVal value As String)
            mChannel = value
        End Set
    End Property
    ''' <summary>Current box reference.</summary>
    Public Property Reference() As String
        Get
            Return mReference
        End Get
        Set(ByVal value As String)
            mReference = value
        End Set
    End Property
    Public Property Standby() As Boolean
        Get
            Return mStandby
        End Get
        Set(ByVal value As Boolean)
            mStandby = value
        End Set
    End Property
    Public Property Mute() As Boolean
        Get
            Return mMute
        End Get
        Set(ByVal value As Boolean)
            mMute = value
        End Set
    End Property
    Public Property Volume() As Integer
        Get
            Return mVolume
        End Get
        Set(ByVal value As Integer)
            ' Both bounds are inclusive, so 0 and 100 are accepted. A value such as 101 or -1
            ' throws instead, and mVolume keeps its previous value.
            If value >= 0 AndAlso value <= 100 Then
                mVolume = value
            Else
                Throw New StatusException(Nothing, "Volume value must be between 0 and 100!")
            End If
        End Set
    End Property
    Public Property CurrentEvent() As String
        Get
            Return mCurrentEvent
        End Get
        Set(ByVal value As String)
            mCurrentEvent = value
        End Set
    End Property

    ''' <summary>
    ''' Channel, Reference and CurrentEvent stay Nothing, Standby and Mute stay False, and Volume
    ''' stays 0 until they are set.
    ''' </summary>
    Public Sub New()
    End Sub
End Class

''' <summary>
''' One list entry. Marker set to True marks it as a separator rather than a selectable channel.
''' </summary>
Public Class Channel
    Private mName As String
    Private mReference As String
    Private mSelected As Boolean
    Private mMarker As Boolean 'Boolean to store whether a channel is "enumerable" or a separator.

    Public Property Name() As String
        Get
            Return mName
        End Get
        Set(ByVal value As String)
            mName = value
        End Set
    End Property

    ''' <summary>The current reference of the channel.</summary>
    Public Property Reference() As String
        Get
            Return mReference
        End Get
        Set(ByVal value As String)
            mReference = value
        End Set
    End Property

    ''' <summary>Gets whether the channel is selected.</summary>
    Public Property Selected() As Boolean
        Get
            Return mSelected
        End Get
        Set(ByVal value As Boolean)
            mSelected = value
        End Set
    End Property

    ''' <summary>Gets whether the channel is a separator.</summary>
    Public Property Marker() As Boolean
        Get
            Return mMarker
        End Get
        Set(ByVal value As Boolean)
            mMarker = value
        End Set
    End Property

    ''' <summary>
    ''' Only the name and reference are set, so a new channel starts unselected and is not a
    ''' separator.
    ''' </summary>
    Public Sub New(ByVal Name As String, ByVal Reference As String)
        mName = Name
        mReference = Reference
    End Sub

    ''' <summary>
    ''' Name and Reference stay Nothing until assigned through the properties.
    ''' </summary>
    Public Sub New()
    End Sub

End Class

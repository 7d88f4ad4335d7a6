' Read-only set of transit figures that code in the same assembly fills through the Friend fields
' and clients read through the properties. The day counts are plain integers, and the cutoff and
' pickup times are kept as text without parsing.
Imports System.Runtime.InteropServices

<ClassInterface(ClassInterfaceType.AutoDual)> _
Public Class _IntData
    Friend CutoffTimeText As String
    Friend HolidayTally As Integer
    Friend TransitDayTotal As Integer
    Friend CustomsDelayCounter As Integer
    Friend RestDayCounter As Integer
    Friend PickupTimeText As String = ""
    ''' <summary>
    ''' Sets all four counters to 0 and both time texts to "". A result that is never filled in
    ''' therefore reads as zeros and "" rather than Nothing.
    ''' </summary>
    Public Sub New()
        RestDayCounter = 0
        CustomsDelayCounter = 0
        CutoffTimeText = ""
        TransitDayTotal = 0
        HolidayTally = 0
        PickupTimeText = ""
    End Sub

    Public ReadOnly Property PickupTime() As String
        Get
            Return PickupTimeText
        End Get

    End Property

    Public ReadOnly Property HolidayCount() As Integer
        Get
            Return HolidayTally
        End Get
    End Property

    Public ReadOnly Property TotalTransitDays() As Integer
        Get
            Return TransitDayTotal
        End Get

    End Property


    Public ReadOnly Property CustomerCenterCutoff() As String
        Get
            Return CutoffTimeText
        End Get
    End Property

    Public ReadOnly Property CustomsDelayDays() As Integer
        Get
            Return CustomsDelayCounter
        End Get

    End Property


    Public ReadOnly Property RestDays() As Integer
        Get
            Return RestDayCounter
        End Get
    End Property


End Class

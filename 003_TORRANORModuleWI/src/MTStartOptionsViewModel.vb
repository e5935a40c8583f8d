' View model for the options shown when starting or continuing a maintenance: the next or last
' date, the reminder and processed dates, recipients, a comment, and choices to close or stop.
' Several properties are linked. Setting DateNextLast derives DateRemind. IsNext and IsLast clear
' each other. StopMT hides the new dates, HideNewDatesPerm overrides ShowNewDates, and
' IsMaintainFirstStart hides the processed date. RemindToMT has to be set before DateNextLast,
' because the reminder is worked out only when DateNextLast is set. CheckDates checks the entries
' before they are accepted.
Imports TORRANOR.Framework.Core
Imports ISH.BLL.Localization
Imports ISH.Localization
Imports ISH

Public Class MTStartOptionsViewModel
    Inherits DialogViewModel

    ''' <summary>
    ''' Optional offset from the next date to the reminder; when it has no value, a configured day
    ''' offset is used.
    ''' </summary>
    Private m_RemindToMT As TimeSpan? = Nothing
    Public Property RemindToMT As TimeSpan?
        Get
            Return m_RemindToMT
        End Get
        Set(value As TimeSpan?)
            m_RemindToMT = value
            OnPropertyChanged("RemindToMT")
        End Set
    End Property

    Private m_ShowDateProcessed As Boolean = True
    Public Property ShowDateProcessed As Boolean
        Get
            Return m_ShowDateProcessed
        End Get
        Set(value As Boolean)
            m_ShowDateProcessed = value
            OnPropertyChanged("ShowDateProcessed")
        End Set
    End Property

    Private m_ShowNewDates As Boolean = True
    Public Property ShowNewDates As Boolean
        Get
            ' HideNewDatesPerm wins over the stored flag, which is kept, so clearing
            ' HideNewDatesPerm brings back the previous value.
            If m_HideNewDatesPerm Then Return False
            Return m_ShowNewDates
        End Get
        Set(value As Boolean)
            m_ShowNewDates = value
            OnPropertyChanged("ShowNewDates")
        End Set
    End Property

    Private m_ShowDateOptions As Boolean = True
    Public Property ShowDateOptions As Boolean
        Get
            Return m_ShowDateOptions
        End Get
        Set(value As Boolean)
            m_ShowDateOptions = value
            OnPropertyChanged("ShowDateOptions")
        End Set
    End Property

    Private m_ShowStopMT As Boolean = True
    Public Property ShowStopMT As Boolean
        Get
            Return m_ShowStopMT
        End Get
        Set(value As Boolean)
            m_ShowStopMT = value
            OnPropertyChanged("ShowStopMT")
        End Set
    End Property

    Private m_HideNewDatesPerm As Boolean = False
    Public Property HideNewDatesPerm As Boolean
        Get
            Return m_HideNewDatesPerm
        End Get
        Set(value As Boolean)
            m_HideNewDatesPerm = value
            OnPropertyChanged("HideNewDatesPerm")
            ' ShowNewDates is announced too, because its getter depends on this flag.
            OnPropertyChanged("ShowNewDates")
        End Set
    End Property

    Private m_IsNextDateValid As Boolean = True
    Public Property IsNextDateValid As Boolean
        Get
            Return m_IsNextDateValid
        End Get
        Set(value As Boolean)
            m_IsNextDateValid = value
            OnPropertyChanged("IsNextDateValid")
            OnPropertyChanged("IsNextDateInvalid")
        End Set
    End Property

    ''' <summary>
    ''' Inverse of IsNextDateValid; its setter raises the change for both.
    ''' </summary>
    Public ReadOnly Property IsNextDateInvalid As Boolean
        Get
            Return Not m_IsNextDateValid
        End Get
    End Property

    Dim m_DateNextLast As Date?
    Public Property DateNextLast As Date?
        Get
            Return m_DateNextLast
        End Get
        Set(ByVal value As Date?)
            m_DateNextLast = value

            'Vorausberechnung der Erinnerung: Standard: Separate Konfiguration zu Erinerungsdatenmanagement anzeigen
            '                                 Sonst Datumt umrechnung anhand zugeordneter Wartungstypdefinition
            If value.HasValue Then
                ' With no offset set, the configured day offset is used (default -14), so a next
                ' date on day 30 gives a reminder on day 16. A null value leaves DateRemind as it
                ' was.
                If Not RemindToMT.HasValue Then DateRemind = value.Value.AddDays(PropertyService.Get(Of Integer)("RKVView.MT.RemindOffset", -14))
                ' With an offset set, it is added to the date instead; the two conditions exclude
                ' each other.
                If RemindToMT.HasValue Then DateRemind = value.Value.Add(RemindToMT.Value)
            End If

            OnPropertyChanged("DateNextLast")
        End Set
    End Property

    Dim m_DateRemind As Date?
    Public Property DateRemind As Date?
        Get
            Return m_DateRemind
        End Get
        Set(ByVal value As Date?)
            m_DateRemind = value
            OnPropertyChanged("DateRemind")
        End Set
    End Property

    Dim m_DateProcessed As Date?
    Public Property DateProcessed As Date?
        Get
            Return m_DateProcessed
        End Get
        Set(ByVal value As Date?)
            m_DateProcessed = value
            OnPropertyChanged("DateProcessed")
        End Set
    End Property

    Dim m_IsNext As Boolean = True
    Public Property IsNext As Boolean
        Get
            Return m_IsNext
        End Get
        Set(ByVal value As Boolean)
            ' Setting IsNext clears the IsLast field directly; setting it False leaves IsLast as
            ' it is, so both can be False.
            If value Then m_IsLast = False
            m_IsNext = value
            OnPropertyChanged("IsNext")
            OnPropertyChanged("RemindVisibility")
        End Set
    End Property

    Dim m_IsLast As Boolean
    Public Property IsLast As Boolean
        Get
            Return m_IsLast
        End Get
        Set(ByVal value As Boolean)
            If value Then m_IsNext = False '(letzter bearbeiteter)
            m_IsLast = value
            OnPropertyChanged("IsLast")
            OnPropertyChanged("RemindVisibility")
        End Set
    End Property

    Public ReadOnly Property RemindVisibility As System.Windows.Visibility
        Get
            ' The reminder is hidden in "last" mode, and CheckDates then skips the check that
            ' compares reminder and next date.
            If IsLast Then Return System.Windows.Visibility.Collapsed
            Return System.Windows.Visibility.Visible
        End Get
    End Property

    Dim m_IsConinuing As Boolean = False
    Public Property IsContinuing As Boolean
        Get
            Return m_IsConinuing
        End Get
        Set(ByVal value As Boolean)
            m_IsConinuing = value
            OnPropertyChanged("IsContinuing")
        End Set
    End Property

    Dim m_IsMaintainFirstStart As Boolean = False
    Public Property IsMaintainFirstStart As Boolean
        Get
            Return m_IsMaintainFirstStart
        End Get
        Set(ByVal value As Boolean)
            m_IsMaintainFirstStart = value

            ' On a first start the processed date is hidden, so CheckDates does not question it.
            ShowDateProcessed = Not value
            OnPropertyChanged("IsMaintainFirstStart")
        End Set
    End Property

    Dim m_Names As String
    Public Property Names As String
        Get
            Return m_Names
        End Get
        Set(ByVal value As String)
            m_Names = value
            OnPropertyChanged("Names")
        End Set
    End Property

    Dim m_PNRs As String
    Public Property PNRs As String
        Get
            Return m_PNRs
        End Get
        Set(ByVal value As String)
            m_PNRs = value
            OnPropertyChanged("PNRs")
        End Set
    End Property

    Dim m_Mails As String
    Public Property Mails As String
        Get
            Return m_Mails
        End Get
        Set(ByVal value As String)
            m_Mails = value
            OnPropertyChanged("Mails")
        End Set
    End Property

    Dim m_CloseMT As Boolean
    Dim m_StopMT As Boolean
    Dim m_Comment As String

    Public Property Comment As String
        Get
            Return m_Comment
        End Get
        Set(ByVal value As String)
            m_Comment = value
            OnPropertyChanged("Comment")
        End Set
    End Property

    Public Property CloseMT As Boolean
        Get
            Return m_CloseMT
        End Get
        Set(ByVal value As Boolean)
            m_CloseMT = value
            OnPropertyChanged("CloseMT")
        End Set
    End Property

    Public Property StopMT As Boolean
        Get
            Return m_StopMT
        End Get
        Set(ByVal value As Boolean)
            m_StopMT = value
            ' Stopping hides the new dates, and un-stopping shows them again unless
            ' HideNewDatesPerm is set.
            ShowNewDates = Not value
            OnPropertyChanged("StopMT")
        End Set
    End Property

    ''' <summary>
    ''' Returns False to keep the dialog open, either because the user declined a warning or because
    ''' required dates are missing.
    ''' </summary>
    Public Function CheckDates() As Boolean

        If Me.ShowDateProcessed Then
            If Me.DateProcessed IsNot Nothing Then
                ' A processed date in the future asks for confirmation; answering No cancels.
                If Me.DateProcessed > Date.Now Then
                    If MsgBox(DirectCast(ISHResourceManager.SR, ResourceManager).GetResource("TORRANOR.Modules.WI.MessageText$QUESTION_PROCDT_NEWER"), MsgBoxStyle.YesNo Or MsgBoxStyle.Question) = MsgBoxResult.No Then Return False
                End If
            End If
        End If

        ' A reminder later than the next date asks for confirmation, but only outside "last" mode
        ' and when both dates are set.
        If Not IsLast AndAlso DateNextLast.HasValue AndAlso DateRemind.HasValue Then
            If DateRemind > DateNextLast Then
                If MsgBox(DirectCast(ISHResourceManager.SR, ResourceManager).GetResource("TORRANOR.Modules.WI.MessageText$QUESTION_REMINDDT_NEWER"), MsgBoxStyle.YesNo Or MsgBoxStyle.Question) = MsgBoxResult.No Then Return False
            End If
        End If

        ' When new dates are shown and the maintenance is not stopped, both dates are required; if
        ' either is missing, an error is shown and the check fails.
        If Not Me.StopMT AndAlso Me.ShowNewDates Then
            If Not DateNextLast.HasValue OrElse Not DateRemind.HasValue Then
                MsgBox(DirectCast(ISHResourceManager.SR, ResourceManager).GetResource("TORRANOR.Modules.WI.MessageText$ERROR_START_DATES_INCORRECT"), MsgBoxStyle.Exclamation, DirectCast(ISHResourceManager.SR, ResourceManager).GetResource("TORRANOR.Modules.WI.DialogHeader$START_MT"))
                Return False
            End If
        End If

        Return True
    End Function
End Class

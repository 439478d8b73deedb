' Declares part of the log window class, a Telerik ribbon window that can raise property-change
' notifications. It nests a holder of deletion settings and a one-string delegate. The nested
' class only stores values through plain get/set properties with no checks, so callers must set
' whichever fields apply before reading them.
Imports System.ComponentModel
Imports ElvaVo.SureSyncEnums
Imports Telerik.Windows.Controls

Namespace SyncLog
Partial Public Class SyncLog
    Inherits RadRibbonWindow
    Implements INotifyPropertyChanged

    Partial Private Class DeleteLogParms
        ''' <summary>
        ''' Fields start at their type defaults: 0 for the filter and False for the flags.
        ''' </summary>
        Private _LogFilter As Integer
        Private _DeleteCurrentJob As Boolean
        Private _DeleteAll As Boolean
        Private _KeepUnscheduled As Boolean
        ''' <summary>
        ''' Holds Date.MinValue until assigned.
        ''' </summary>
        Private _DeleteOlderThan As Date

        Property LogFilter As Integer
            Get
                Return _LogFilter
            End Get
            Set(value As Integer)
                _LogFilter = value
            End Set
        End Property

        Property DeleteCurrentJob As Boolean
            Get
                Return _DeleteCurrentJob
            End Get
            Set(value As Boolean)
                _DeleteCurrentJob = value
            End Set
        End Property

        Property DeleteAll As Boolean
            Get
                Return _DeleteAll
            End Get
            Set(value As Boolean)
                _DeleteAll = value
            End Set
        End Property

        Property KeepUnscheduled As Boolean
            Get
                Return _KeepUnscheduled
            End Get
            Set(value As Boolean)
                _KeepUnscheduled = value
            End Set
        End Property

        Property DeleteOlderThan As Date
            Get
                Return _DeleteOlderThan
            End Get
            Set(value As Date)
                _DeleteOlderThan = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Fits any Sub that takes a single String argument.
    ''' </summary>
    Private Delegate Sub OneParmDelegate(value As String)

End Class

End Namespace

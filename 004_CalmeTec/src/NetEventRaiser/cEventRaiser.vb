' Writes one entry to a Windows event log on a named machine, using values held in properties that
' are set beforehand. Callers fill Log, MachineName, SourceName, MessageString and TypeEvent, then
' call RaiseEv. If the source is not yet registered on that machine, RaiseEv first hands the same
' log, machine and source to cEventObject to register it, then writes the message under that
' source.
Namespace NetEventRaiser
Public Class cEventRaiser
   
    Private m_MachineName As String
    Private m_Log As String
    Private m_SourceName As String
    Private m_NetWorkName As String
    Private m_MessageString As String
    Private m_TypeEvent As EventLogEntryType
    Private m_IdEvent As Integer


    Public Property MachineName() As String

        Get
            Return m_MachineName
        End Get
        Set(ByVal Value As String)
            m_MachineName = Value
        End Set
    End Property

    Public Property Log() As String

        Get
            Return m_Log
        End Get
        Set(ByVal Value As String)
            m_Log = Value
        End Set
    End Property

    Public Property SourceName() As String

        Get
            Return m_SourceName
        End Get
        Set(ByVal Value As String)
            m_SourceName = Value
        End Set
    End Property

    Public Property NetWorkName() As String

        Get
            Return m_NetWorkName
        End Get
        Set(ByVal Value As String)
            m_NetWorkName = Value
        End Set
    End Property

    Public Property MessageString() As String

        Get
            Return m_MessageString
        End Get
        Set(ByVal Value As String)
            m_MessageString = Value
        End Set
    End Property

    Public Property TypeEvent() As EventLogEntryType

        Get
            Return m_TypeEvent
        End Get
        Set(ByVal Value As EventLogEntryType)
            m_TypeEvent = Value
        End Set
    End Property

    Public Property IdEvent() As Integer

        Get
            Return m_IdEvent
        End Get
        Set(ByVal Value As Integer)
            m_IdEvent = Value
        End Set
    End Property

    ''' <summary>
    ''' Reads the property values at call time, so a property changed between calls affects the next
    ''' entry. A fresh EventLog is created and disposed on each call.
    ''' </summary>
    Public Sub RaiseEv()

        Dim oEventLog As New EventLog
        Dim oEventSource As cEventObject


        With oEventLog

            .Log = Log
            .MachineName = MachineName

            'Se la sorgente non è presente

            If Not EventLog.SourceExists(SourceName, MachineName) Then

                'La creo
                oEventSource = New cEventObject

                oEventSource.MachineName = MachineName
                oEventSource.SourceName = SourceName
                oEventSource.Log = Log

                ' InserNewLog registers the source and writes its own "Creazione Log" information
                ' entry. The first call for a new source therefore leaves two entries: that one,
                ' then MessageString.
                oEventSource.InserNewLog()

            End If

            'Effettuo la scrittura
            .Source = SourceName
            .WriteEntry(MessageString, TypeEvent)

        End With
        oEventLog.Dispose()


    End Sub

End Class

End Namespace

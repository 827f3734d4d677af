' Writes one entry to the Windows Application event log under the source "SimpleExport Service"
' each time an instance is constructed. The constructor stores the text and entry type and writes
' immediately, so changing Message or MessageType afterwards writes nothing further.
Imports System.Security
Imports System.Security.Permissions
Imports System.Diagnostics

Public Class SysLog
   Implements IDisposable

   Private _message As String
   Private _messageType As EventLogEntryType

   Public Sub New(ByVal msg As String, ByVal msgType As EventLogEntryType)
       _message = msg
       _messageType = msgType
       WriteLog()
   End Sub

   Private Sub WriteLog()
       ' A fresh EventLog is opened for every entry and closed right after writing, so no handle
       ' is kept between entries.
       Dim asysLog As New EventLog("Application")
       asysLog.Source = "SimpleExport Service"
       asysLog.WriteEntry(Message, MessageType)
       asysLog.Close()
   End Sub

   Public Property Message() As String
       Get
           Return _message
       End Get
       Set(ByVal Value As String)
           _message = Value
       End Set
   End Property

   Public Property MessageType() As EventLogEntryType
       Get
           Return _messageType
       End Get
       Set(ByVal Value As EventLogEntryType)
           _messageType = Value
       End Set
   End Property

#Region "IDisposable Support"
   Private disposedValue As Boolean = False ' To detect redundant calls

   ' IDisposable
   Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
       ' Nothing is released here; the call only marks the instance as disposed.
       If Not Me.disposedValue Then
           If disposing Then
           End If
       End If
       Me.disposedValue = True
   End Sub

   ' Do not change or add Overridable to these methods.
   ' Put cleanup code in Dispose(ByVal disposing As Boolean) above.
   Public Overloads Sub Dispose() Implements IDisposable.Dispose
       Dispose(True)
       GC.SuppressFinalize(Me)
   End Sub

#End Region

End Class

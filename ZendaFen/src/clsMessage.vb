Imports System
Imports System.Data.Odbc

''' <summary>
''' Holds one queued row from PELLETOMail. Every field is a string because the reader converts each
''' column with ToString, so a null column arrives as an empty string.
''' </summary>
Public Class clsMessage
  Private m_sMessage_id As String
  Private m_sSendTo As String
  Private m_sCC As String
  Private m_sPriority As String
  Private m_sSubject As String
  Private m_sMessage As String
  Private m_sMailFormat As String

  ''' <summary>
  ''' Per-message body format. HTML in any letter case gives an HTML body, and an empty value falls
  ''' back to the service-wide MailFormat setting.
  ''' </summary>
  Public Property MailFormat As String
    Get
      MailFormat = m_sMailFormat
    End Get
    Set(ByVal Value As String)
      m_sMailFormat = Value
    End Set
  End Property

  Public Property Message_id As String
    Get
      Message_id = m_sMessage_id
    End Get
    Set(ByVal Value As String)
      m_sMessage_id = Value
    End Set
  End Property

  Public Property SendTo As String
    Get
      SendTo = m_sSendTo
    End Get
    Set(ByVal Value As String)
      m_sSendTo = Value
    End Set
  End Property

  Public Property CC As String
    Get
      CC = m_sCC
    End Get
    Set(ByVal Value As String)
      m_sCC = Value
    End Set
  End Property

  Public Property Priority As String
    Get
      Priority = m_sPriority
    End Get
    Set(ByVal Value As String)
      m_sPriority = Value
    End Set
  End Property

  Public Property Subject As String
    Get
      Subject = m_sSubject
    End Get
    Set(ByVal Value As String)
      m_sSubject = Value
    End Set
  End Property

  Public Property Message As String
    Get
      Message = m_sMessage
    End Get
    Set(ByVal Value As String)
      m_sMessage = Value
    End Set
  End Property
End Class

' Carries the data for an AI chat message event: a subject, the question asked and the
' AIChatMessage involved, all set at construction and read-only afterwards. The one writable
' member, Cancel, starts False in both constructors and is the only way a handler can pass an
' answer back to the code that raised the event.
Imports System.ComponentModel

Public Class AIChatMessageEventArgs
    Inherits EventArgs

#Region " COM GUIDs "
    ' These  GUIDs provide the COM identity for this class
    ' and its COM interfaces. If you change them, existing
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "6A611DC2-5198-4B3F-8145-E1E288798D59"
    Public Const InterfaceId As String = "46BBFA56-76CF-4E69-A94B-DB3379FB0DF4"
    Public Const EventsId As String = "FA32B20D-946E-441B-A987-3B519D43DED0"
#End Region

#Region " Private Parameters "
    Private p_Cancel As Boolean
    Private p_Subject As String
    Private p_Question As String
    Private p_AIChatMessage As AIChatMessage
#End Region

#Region " Constructors "

    ''' <summary>
    ''' The parameterless form leaves Subject, Question and AIChatMessage as Nothing and sets only
    ''' Cancel.
    ''' </summary>
    <Description("Creates and returns a new AIChatMessageEventArgs object.")>
    Public Sub New()
        p_Cancel = False
    End Sub

    <Description("Creates and returns a new AIChatMessageEventArgs object.")>
    Public Sub New(Subject As String, Question As String, AIChatMessage As AIChatMessage)
        p_Cancel = False

        p_Subject = Subject
        p_Question = Question
        p_AIChatMessage = AIChatMessage
    End Sub

#End Region

#Region " Public Properties "

    <Description("Gets the Subject that this event is related to.")>
    Public ReadOnly Property Subject As String
        Get
            Return p_Subject
        End Get
    End Property

    <Description("Gets the AI chat question that this event is related to.")>
    Public ReadOnly Property Question As String
        Get
            Return p_Question
        End Get
    End Property

    <Description("Gets AIChatMessage object that this event is related to.")>
    Public ReadOnly Property AIChatMessage As AIChatMessage
        Get
            Return p_AIChatMessage
        End Get
    End Property

    ''' <summary>
    ''' Handlers set this to True to ask the raiser to skip processing the message; the class itself
    ''' only stores the flag and never acts on it.
    ''' </summary>
    <Description("Gets or sets a value that indicates if the AI Chat Message event should be processed.")>
    Public Property Cancel As Boolean
        Get
            Return p_Cancel
        End Get
        Set(value As Boolean)
            p_Cancel = value
        End Set
    End Property

#End Region
End Class

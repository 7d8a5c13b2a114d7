' Holds the data passed with drill-down events. DrillDownEventArgs carries the subject, object
' name, user and a keyed Collection of data values, all set at construction. It also carries a
' Cancel flag that starts False and is the handler's only way to answer the raiser. DrilldownEvent
' holds the same fields with the values as a list of string dictionaries, and DrillDownDataValues
' describes one value with its name, data type and a string form for COM.
Imports System.ComponentModel
Imports System.Runtime.InteropServices

Public Class DrilldownEvent
    Public Property Subject As String
    Public Property Name As String
    Public Property User As String
    ''' <summary>
    ''' Each list entry is one dictionary of string keys to string values; the class imposes no
    ''' shape on them.
    ''' </summary>
    Public Property DataValues As List(Of Dictionary(Of String, String))
End Class
Public Class DrillDownEventArgs
    Inherits EventArgs

#Region " COM GUIDs "
    ' These  GUIDs provide the COM identity for this class
    ' and its COM interfaces. If you change them, existing
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "22A7A8BC-4799-4EB9-BFFC-BE2AF2F2B10F"
    Public Const InterfaceId As String = "22A7A8BC-4799-4EB9-BFFC-BE2AF2F2B10F"
    Public Const EventsId As String = "74FCBC586-0A6F-4624-A8B4-42656FC8D5F8"
#End Region

#Region " Private Parameters "

    Private p_Cancel As Boolean
    Private p_Subject As String
    Private p_Name As String
    Private p_User As String
    Private p_DataValues As zalteza.WindowsForms.Library.Collection

#End Region

#Region " Constructors "

    ''' <summary>
    ''' The parameterless form leaves Subject, Name, User and DataValues as Nothing.
    ''' </summary>
    <Description("Creates and returns a new DrillDownEventArgs object.")>
    Public Sub New()
        p_Cancel = False
    End Sub

    <Description("Creates and returns a new DrillDownEventArgs object.")>
    Public Sub New(Subject As String, Name As String, User As String, DataValues As Collection)
        p_Cancel = False

        p_Subject = Subject
        p_Name = Name
        p_User = User
        ' Stores the given reference. Collection is a class, so handlers work on the raiser's own
        ' collection, and changes made through it are seen by both sides.
        p_DataValues = DataValues
    End Sub

#End Region

#Region " Public Properties "

    <Description("Gets the Subject that this event is related to.")>
    Public ReadOnly Property Subject As String
        Get
            Return p_Subject
        End Get
    End Property

    <Description("Gets the name of the object that this event is related to.")>
    Public ReadOnly Property Name As String
        Get
            Return p_Name
        End Get
    End Property

    <Description("Gets the name of the user that this event is related to.")>
    Public ReadOnly Property User As String
        Get
            Return p_User
        End Get
    End Property

    <Description("Gets the data values that relate to this event.")>
    Public ReadOnly Property DataValues As Collection
        Get
            Return p_DataValues
        End Get
    End Property

    ''' <summary>
    ''' Handlers set this to True to ask the raiser to skip the drill-down; the class only stores
    ''' the flag.
    ''' </summary>
    <Description("Gets or sets a value that indicates if the DrillDown event should be processed. (only valid for DrillDown event).")>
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

<ComClass(DrillDownDataValues.ClassId, DrillDownDataValues.InterfaceId, DrillDownDataValues.EventsId)>
<Description("Object that represents a grid column for drill down event arguments")>
Public Class DrillDownDataValues

#Region " COM GUIDs "
    ' These  GUIDs provide the COM identity for this class
    ' and its COM interfaces. If you change them, existing
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "3A9165BE-299A-4135-9B40-FB3C47300ECF"
    Public Const InterfaceId As String = "B4FD8E4C-6020-4E24-9525-C8CB9FBBB62A"
    Public Const EventsId As String = "231D3439-018D-4103-9182-466CE704C572"
#End Region

#Region " Private Parameters "

    Private p_Name As String
    Private p_Value As Object
    Private p_DataType As String

#End Region

    Public Property Name As String
        Get
            Return p_Name
        End Get
        Set(value As String)
            p_Name = value
        End Set
    End Property

    ''' <summary>
    ''' Hidden from COM clients, who read COMValue instead.
    ''' </summary>
    <ComVisible(False)>
    Public Property Value As Object
        Get
            Return p_Value
        End Get
        Set(value As Object)
            p_Value = value
        End Set
    End Property

    Public Property DataType As String
        Get
            Return p_DataType
        End Get
        Set(value As String)
            p_DataType = value
        End Set
    End Property

    ''' <summary>
    ''' String form of Value: Nothing gives an empty string and anything else gives its ToString, so
    ''' an Integer 42 reads "42".
    ''' </summary>
    Public ReadOnly Property COMValue As String
        Get
            If Value Is Nothing Then
                Return ""
            Else
                Return Value.ToString
            End If
        End Get
    End Property
End Class

' Stand-in for Telerik.Web.UI's scheduler types: Appointment, Resource, ResourceType, the enums and the event arguments.
Namespace Telerik.Web.UI

    Public Enum SchedulerViewType
        DayView
        WeekView
        MonthView
    End Enum

    ''' <summary>Auto: a day cell keeps its height and scrolls; Expand: it grows to show every appointment.</summary>
    Public Enum OverflowBehavior
        Auto
        Expand
    End Enum

    ''' <summary>One resource of an appointment: its type name, key and display text.</summary>
    Public Class Resource
        Public Sub New(type As String, key As Object, text As String)
            Me.Type = type
            Me.Key = key
            Me.Text = text
        End Sub

        Public Property Type As String
        Public Property Key As Object
        Public Property Text As String
    End Class

    Public Class ResourceCollection
        Inherits List(Of Resource)

        ''' <summary>The resource of that type (case-insensitive), or Nothing.</summary>
        Public Function GetResourceByType(type As String) As Resource
            Return Find(Function(r) String.Equals(r.Type, type, StringComparison.OrdinalIgnoreCase))
        End Function
    End Class

    ''' <summary>
    ''' A kind of resource of the scheduler's appointments (markup: ResourceTypes). An appointment's key
    ''' is its data item's ForeignKeyField; the names come from the rows of DataSourceID (KeyField, TextField).
    ''' </summary>
    Public Class ResourceType
        Public Property Name As String = ""
        Public Property ForeignKeyField As String = ""
        Public Property KeyField As String = ""
        Public Property TextField As String = ""
        Public Property DataSourceID As String = ""
    End Class

    Public Class ResourceTypeCollection
        Inherits ObjectModel.Collection(Of ResourceType)
    End Class

    ''' <summary>One booking shown by the scheduler.</summary>
    Public Class Appointment
        Public Property ID As Object
        Public Property Subject As String = ""
        Public Property Start As Date
        Public Property [End] As Date
        ''' <summary>The data row (DataRowView for a SqlDataSource or a DataTable); Nothing after a postback.</summary>
        Public Property DataItem As Object
        Public ReadOnly Property Resources As New ResourceCollection()
        Public Property AllowEdit As Boolean = True
        Public Property ToolTip As String = ""
        Public Property CssClass As String = ""

        ''' <summary>A copy with the same ID, subject and resources (not the data item).</summary>
        Public Function CloneAppointment() As Appointment
            Dim a As New Appointment With {.ID = ID, .Subject = Subject, .Start = Start, .End = [End], .AllowEdit = AllowEdit,
                                           .ToolTip = ToolTip, .CssClass = CssClass}
            a.Resources.AddRange(Resources)
            Return a
        End Function
    End Class

    Public Class SchedulerEventArgs
        Inherits EventArgs

        Public Sub New(appointment As Appointment)
            Me.Appointment = appointment
        End Sub

        Public ReadOnly Property Appointment As Appointment
    End Class

    Public Class SchedulerCancelEventArgs
        Inherits EventArgs

        Public Sub New(appointment As Appointment)
            Me.Appointment = appointment
        End Sub

        Public ReadOnly Property Appointment As Appointment
        Public Property Cancel As Boolean
    End Class

    Public Class AppointmentUpdateEventArgs
        Inherits SchedulerCancelEventArgs

        Public Sub New(appointment As Appointment, modifiedAppointment As Appointment)
            MyBase.New(appointment)
            Me.ModifiedAppointment = modifiedAppointment
        End Sub

        Public ReadOnly Property ModifiedAppointment As Appointment
    End Class

    Public Class SchedulerNavigationCompleteEventArgs
        Inherits EventArgs

        Public Sub New(command As String)
            Me.Command = command
        End Sub

        ''' <summary>"prev", "next" or "today".</summary>
        Public ReadOnly Property Command As String
    End Class

End Namespace

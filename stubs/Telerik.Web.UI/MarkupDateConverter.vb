' Stand-in for Telerik.Web.UI (markup dates): lets a date be written in markup (SelectedDate="2024-03-05") under Mono's page compiler.
Imports System.ComponentModel.Design.Serialization

Namespace Telerik.Web.UI

    ''' <summary>A DateTimeConverter that also gives the page compiler the code for a date (New Date(ticks)).</summary>
    Public Class MarkupDateConverter
        Inherits DateTimeConverter

        Public Overrides Function CanConvertTo(context As ITypeDescriptorContext, destinationType As Type) As Boolean
            Return destinationType Is GetType(InstanceDescriptor) OrElse MyBase.CanConvertTo(context, destinationType)
        End Function

        Public Overrides Function ConvertTo(context As ITypeDescriptorContext, culture As CultureInfo, value As Object, destinationType As Type) As Object
            If destinationType Is GetType(InstanceDescriptor) AndAlso TypeOf value Is Date Then
                Return New InstanceDescriptor(GetType(Date).GetConstructor({GetType(Long)}), New Object() {CDate(value).Ticks})
            End If
            Return MyBase.ConvertTo(context, culture, value, destinationType)
        End Function
    End Class

End Namespace

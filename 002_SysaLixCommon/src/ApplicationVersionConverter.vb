Imports System.ComponentModel
Imports System.Globalization

''' <summary> Показать и задать ApplicationVersion в PropertyGrid строкой "Майор.Минор.Бил.Приватное"</summary>
Public Class ApplicationVersionConverter
    Inherits ExpandableObjectConverter

    ''' <summary>
    ''' Strings are accepted on top of what the expandable base converter accepts, so typed text in
    ''' the grid can be parsed.
    ''' </summary>
    Public Overrides Function CanConvertFrom(ByVal context As ITypeDescriptorContext, ByVal sourceType As Type) As Boolean
        Return sourceType Is GetType(String) OrElse MyBase.CanConvertFrom(context, sourceType)
    End Function

    Public Overrides Function ConvertFrom(ByVal context As ITypeDescriptorContext, ByVal culture As CultureInfo, ByVal value As Object) As Object
        If TypeOf value Is String Then
            Dim parts() As String = CStr(value).Split("."c)
            If parts.Length <> 4 Then Throw New FormatException("Version must be Major.Minor.Build.Private: " & CStr(value))
            Dim version As New ApplicationVersion
            ' CShort throws on text that is not a number or that lies outside -32768 to 32767,
            ' such as "40000".
            version.Major = CShort(parts(0))
            version.Minor = CShort(parts(1))
            version.Build = CShort(parts(2))
            version.Private = CShort(parts(3))
            Return version
        End If
        Return MyBase.ConvertFrom(context, culture, value)
    End Function

    Public Overrides Function ConvertTo(ByVal context As ITypeDescriptorContext, ByVal culture As CultureInfo, ByVal value As Object, ByVal destinationType As Type) As Object
        If destinationType Is GetType(String) AndAlso TypeOf value Is ApplicationVersion Then
            Dim version As ApplicationVersion = DirectCast(value, ApplicationVersion)
            ' Joining the four fields with "." gives the same shape that ConvertFrom parses, so a
            ' value survives a round trip through the grid.
            Return String.Join(".", version.Major, version.Minor, version.Build, version.Private)
        End If
        ' Other destination types, and values that are not ApplicationVersion, are left to the
        ' base converter.
        Return MyBase.ConvertTo(context, culture, value, destinationType)
    End Function
End Class

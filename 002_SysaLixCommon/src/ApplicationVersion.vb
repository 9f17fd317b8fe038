Imports System.ComponentModel

''' <summary> Задет Майор .Минор Бил. Приватное</summary>
<TypeConverter(GetType(ApplicationVersionConverter))> _
Public Class ApplicationVersion

    ''' <summary>
    ''' Each of the four Short fields holds one part of the version number. The properties read and
    ''' write these fields directly with no range check, so negative values and any Short value are
    ''' kept as given. The TypeConverter attribute on the class links it to
    ''' ApplicationVersionConverter, which ComponentModel-based tools use to convert the object.
    ''' </summary>
    Private _Major As Short
    Private _Minor As Short
    Private _Build As Short
    Private _Private As Short

    ''' <summary> Задет Майор</summary>
    <Description("Set the major part of version number")> _
    Public Property Major() As Short
        Get
            Return _Major
        End Get
        Set(ByVal value As Short)
            _Major = value
        End Set
    End Property

    ''' <summary> Задет Минор</summary>
    <Description("Set the minor part of version number")> _
    Public Property Minor() As Short
        Get
            Return _Minor
        End Get
        Set(ByVal value As Short)
            _Minor = value
        End Set
    End Property

    ''' <summary> Задет Бил</summary>
    <Description("Set the build part of version number")> _
    Public Property Build() As Short
        Get
            Return _Build
        End Get
        Set(ByVal value As Short)
            _Build = value
        End Set
    End Property


    ''' <summary> Задет Приватное</summary>
    <Description("Set the private part of version number")> _
    Public Property [Private]() As Short
        Get
            ' The property name is bracketed because Private is a reserved keyword in Visual
            ' Basic. Without the brackets the declaration would not compile.
            Return _Private
        End Get
        Set(ByVal value As Short)
            _Private = value
        End Set
    End Property

End Class

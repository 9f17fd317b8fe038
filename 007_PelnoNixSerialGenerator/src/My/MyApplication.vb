Namespace My
    Partial Friend Class MyApplication

        ''' <summary>
        ''' Adds no setup; Visual Basic still calls the base constructor implicitly.
        ''' </summary>
        Public Sub New()
        End Sub
    End Class
End Namespace

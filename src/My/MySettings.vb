' Gives the My namespace's settings class a constructor that only calls the base one.
Namespace My
    
    Partial Friend NotInheritable Class MySettings
        
        Public Sub New()
            MyBase.New
        End Sub
    End Class
End Namespace

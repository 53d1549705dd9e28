Namespace Cylaza.Mediware.CAS.Domain
    ''' <summary>What a user may do on a screen.</summary>
    Public Class UserRightsDto
        Public Property Delete As Boolean
    End Class
End Namespace

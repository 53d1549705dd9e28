Namespace Cylaza.Mediware.CAS.Core
    ''' <summary>The users' profiles and rights. The pages here only create it.</summary>
    Public Class UserProfileBLL
    End Class
End Namespace

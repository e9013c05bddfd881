Namespace Karteien
''' <summary>
''' Has no members, so it holds no state and provides no behavior.
''' </summary>
Public Class Grabkonzession

End Class

End Namespace

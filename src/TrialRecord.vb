''' <summary>
''' Trial record holding a format version, defaulting to 1, and reserved seconds.
''' </summary>
Friend NotInheritable Class TrialRecord
    Public Property Version As Integer = 1
    Public Property ReservedSeconds As Double
End Class

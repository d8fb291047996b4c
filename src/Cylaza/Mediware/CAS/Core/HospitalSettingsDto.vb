Namespace Cylaza.Mediware.CAS.Core

    ''' <summary>
    ''' The hospital's settings row: where patient photos are served from, and how out-patients
    ''' are called in (by token at a service point, or otherwise).
    ''' </summary>
    Public Class HospitalSettingsDto

        Public Enum AppointmentModes
            ServicePoint = 1
        End Enum

        Public Property WebImagePath As String
        Public Property AppointmentMode As AppointmentModes

    End Class

End Namespace

''' <summary>
''' Screen rights, as the Mode of AUTSCN holds them: 0 gives no access, 2 gives read-only access
''' (visualisation).
''' </summary>
Public Enum Authorizations
    Visualisation = 2
End Enum

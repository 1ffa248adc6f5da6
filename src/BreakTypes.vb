''' <summary>
''' The achieved outcome of a break.
''' </summary>
Public Enum BreakOutcome
    ''' <summary>
    ''' The values are explicit. Changing them changes any stored or compared numbers.
    ''' </summary>
    Completed = 0
    Skipped = 1
    Postponed = 2
End Enum

''' <summary>
''' Escalation stage of the reminder mechanism.
''' </summary>
Public Enum EscalationLevel
    None = 0
    Soft = 1
    Hard = 2
End Enum

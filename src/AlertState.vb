Imports System.ComponentModel
''' <summary>
''' The state of an alert 
''' </summary>
Public Enum AlertState
    ''' <summary>
    ''' No alert exists or should exist
    ''' </summary>
    <Browsable(False)>
    Acceptable

    ''' <summary>
    ''' An alert warning of a condition deserving investigation exists
    ''' </summary>
    Warning

    ''' <summary>
    ''' A critical alert condition exists
    ''' </summary>
    Critical
End Enum

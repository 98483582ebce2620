Imports ELROREX.SpedV.API.Enums
Imports ELROREX.SpedV.API.Objects.Live

''' <summary>
''' Keeps the latest convoy info. Each part that the server sends sets the value of its name; the
''' values of parts that are not sent stay as they were.
''' </summary>
Public Class ConvoyInfoManager
    ''' <summary>
    ''' Set only from a DrivState part, through Enum.Parse on the value's text. The name, as in
    ''' "Failure", works, and so does the number written as text; any other text throws.
    ''' </summary>
    Public Property DrivState As ConvoyInfoDriveState
    Public Property Damage As Double
    Public Property Progress As Integer
    Public Property Velocity As String
    Public Property Distance As String
    Public Property NearBy As String
    Public Property LKW As String
    Public Property TaskStartCompany As String
    Public Property TaskDestCompany As String
    Public Property OMSI_Line As String
    Public Property OMSI_Circ As String
    Public Property OMSI_Dest As String
    Public Property OMSI_Delay As String
    Public Property OMSI_Next As String

    ''' <summary>
    ''' Applies the parts in list order, so a name sent twice keeps its last value, and names that
    ''' are not in the Select Case are skipped. If a value can't be converted, the exception stops
    ''' the loop and the parts after it are not applied.
    ''' </summary>
    Public Sub RefreshData(changed As List(Of ConvoyInfoPart))
        For Each part As ConvoyInfoPart In changed
            Select Case part.Name
                Case "DrivState" : DrivState = [Enum].Parse(GetType(ConvoyInfoDriveState), part.Value.ToString)
                Case "Damage" : Damage = part.Value
                ' Value is an Object, so it is converted to each property's type at run time. A
                ' Progress of 40.5 becomes 40, because VB rounds halves to even.
                Case "Progress" : Progress = part.Value
                Case "Velocity" : Velocity = part.Value
                Case "Distance" : Distance = part.Value
                Case "NearBy" : NearBy = part.Value
                Case "LKW" : LKW = part.Value
                Case "TaskStartCompany" : TaskStartCompany = part.Value
                Case "TaskDestCompany" : TaskDestCompany = part.Value
                Case "OMSI_Line" : OMSI_Line = part.Value
                Case "OMSI_Circ" : OMSI_Circ = part.Value
                Case "OMSI_Dest" : OMSI_Dest = part.Value
                Case "OMSI_Delay" : OMSI_Delay = part.Value
                Case "OMSI_Next" : OMSI_Next = part.Value
            End Select
        Next
    End Sub
End Class

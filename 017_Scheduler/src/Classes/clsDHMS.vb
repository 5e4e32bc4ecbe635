' Serializable duration split into day, hour, minute and second counts.
Namespace Classes
    <Serializable()> _
    Public Class clsDHMS
        Public iDays As Short
        Public iHours As Short
        Public iMinutes As Short
        Public iSeconds As Short
    End Class
End Namespace

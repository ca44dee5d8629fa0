' Exposes ASMX web methods: one builds a GeoPoint from its arguments and returns its text report,
' one returns the server clock, and one swaps a string stored in the caller's session.
Imports System.Web.Services

<System.Web.Services.WebService(Namespace:="http://tempuri.org/")> _
<System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class Service
    Inherits System.Web.Services.WebService

    <WebMethod()> _
    Public Function GeoPoint(ByVal Datum As String, ByVal x As Double, ByVal y As Double, ByVal z As Double, ByVal n As Double) As String

        ' An exception from the constructor, such as an out-of-range Y, reaches the caller as a
        ' fault.
        Dim pGeoP As New GeoPoint(Datum, x, y, z, n)

        Return pGeoP.AllOut

    End Function

    ''' <summary>
    ''' Returns the current Server Time
    ''' </summary>
    <WebMethod()> _
    Public Function GetServerTime() As DateTime
        Return DateTime.Now
    End Function

    ''' <summary>
    ''' True turns on session state, so the stored value persists between calls in the same session.
    ''' </summary>
    <WebMethod(True)> _
    Public Function SessionData(ByVal newVal As String) As String

        If Session("TheData") Is Nothing Then
            Session("TheData") = newVal
            Return "Session was empty"
        Else
            ' return the existing string stored in the session
            ' and overwrite it with the value newVal
            Dim txt As String = CStr(Session("TheData"))
            Session("TheData") = newVal

            Return txt
        End If
    End Function

End Class

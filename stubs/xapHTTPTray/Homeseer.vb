' Plain stand-in for HomeSeer, a host program that is not rebuilt here: the Application object that
' CreateObject("Homeseer.Application") makes for the status page's "Use Homeseer Header" option,
' with the INI setting and page header the page asks it for.
Namespace Global.Homeseer

    <Runtime.InteropServices.ProgId("Homeseer.Application")>
    Public Class Application

        ''' <summary>
        ''' HomeSeer's own settings are not kept here: the default comes back.
        ''' </summary>
        Public Function GetIniSetting(ByVal sSection As String, ByVal sKey As String, ByVal sDefault As String) As String
            Return sDefault
        End Function

        Public Function GetPageHeader(ByVal sTitle As String, ByVal s2 As String, ByVal s3 As String, ByVal b4 As Boolean, ByVal b5 As Boolean, ByVal b6 As Boolean, ByVal b7 As Boolean, ByVal b8 As Boolean) As String
            Return "</head><body><input type='button' value='Home' onClick=""location.href='/'"">&nbsp;" & sTitle & "<br>"
        End Function

    End Class

End Namespace

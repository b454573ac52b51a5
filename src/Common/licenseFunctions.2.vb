' Checks a stored license against a checksum and falls back to a free-edition result when the
' check fails. getLicensedVersion and getLicensedCompany each read the version, company and serial
' values from the registry and pass them to validateLicense. validateLicense starts its sum from
' getProductComposite, then adds the company name's character codes and the serial's digits. A
' license is accepted only when that sum is divisible by 7.
Namespace Common
Public Class licenseFunctions

    ''' <summary>
    ''' Any product name not matched below yields 0, so validation then rests on the company name
    ''' and serial digits alone.
    ''' </summary>
    Public Shared Function getProductComposite(ByVal productName)

        Dim licenseComposite As Integer
        licenseComposite = 0

        If productName = "Selroro Professional Version 1.8" Then

            licenseComposite = 1003

        ElseIf productName = "Selroro for Visual Manufacturing Version 1.8" Then

            licenseComposite = 250003

        End If

        Return licenseComposite

    End Function

    Public Shared Function validateLicense(ByVal licenseCode, ByVal companyName, ByVal productName)

        Dim x As Integer
        Dim i As Integer

        x = getProductComposite(productName)


        For i = 0 To companyName.Length - 1
            ' Upper-casing each character before taking its code makes the company-name part of
            ' the sum case-insensitive.
            x = x + Asc(companyName.Substring(i, 1).ToUpper)
        Next i

        For i = 0 To licenseCode.Length - 1

            ' Only characters with codes 48 to 57, the digits 0 to 9, count, so letters, dashes
            ' and spaces in the serial are ignored.
            If (Asc(licenseCode.Substring(i, 1)) >= 48 And Asc(licenseCode.Substring(i, 1)) <= 57) Then

                ' The one-character string is converted implicitly to its numeric value, so a "7"
                ' adds 7, not its character code.
                x = x + licenseCode.Substring(i, 1)

            End If

        Next

        If x Mod 7 = 0 Then
            validateLicense = True
        Else
            validateLicense = False
        End If

    End Function

    Public Shared Function getLicensedVersion()

        Dim _licenseVersion As String
        Dim _companyName As String
        Dim _SerialNum As String

        _licenseVersion = systemFunctions.RegValue("SOFTWARE\GarroZa\Selroro\", "SelroroVersion")
        _companyName = systemFunctions.RegValue("SOFTWARE\GarroZa\Selroro\", "CompanyName")
        _SerialNum = systemFunctions.RegValue("SOFTWARE\GarroZa\Selroro\", "SerialNumber")

        ' If any registry value is empty, validation is skipped and the free-edition label is
        ' returned.
        If _licenseVersion <> "" And _companyName <> "" And _SerialNum <> "" Then
            If validateLicense(_SerialNum, _companyName, _licenseVersion) = True Then
                getLicensedVersion = _licenseVersion
            Else
                getLicensedVersion = "Selroro (Free Version)"
            End If
        Else
            getLicensedVersion = "Selroro (Free Version)"
        End If

    End Function
    Public Shared Function getLicensedCompany()

        Dim _licenseVersion As String
        Dim _companyName As String
        Dim _SerialNum As String

        _licenseVersion = systemFunctions.RegValue("SOFTWARE\GarroZa\Selroro\", "SelroroVersion")
        _companyName = systemFunctions.RegValue("SOFTWARE\GarroZa\Selroro\", "CompanyName")
        _SerialNum = systemFunctions.RegValue("SOFTWARE\GarroZa\Selroro\", "SerialNumber")


        If _licenseVersion <> "" And _companyName <> "" And _SerialNum <> "" Then
            If validateLicense(_SerialNum, _companyName, _licenseVersion) = True Then
                getLicensedCompany = _companyName
            Else
                ' An empty string tells the caller there is no validly licensed company.
                getLicensedCompany = ""
            End If
        Else
            getLicensedCompany = ""
        End If

    End Function

End Class
End Namespace

' Checks a stored license and reports which product and company it covers. The product name,
' company name and serial number are read from the registry through systemFunctions.RegValue, then
' run through a checksum in validateLicense. getLicensedVersion and getLicensedCompany repeat the
' same reads and the same check. They differ only in what they return: the product name or a
' free-version label, and the company name or an empty string.
Namespace Common
Public Class licenseFunctions

    ''' <summary>
    ''' Maps an exact product string to its base number for the checksum, so any other spelling or
    ''' casing gives 0.
    ''' </summary>
    Public Shared Function getProductComposite(ByVal productName)
        Dim prod
        Select Case productName
            Case "Selroro Professional Version 1.9"
                prod = 1004
            Case "Selroro for Visual Manufacturing Version 1.9"
                prod = 250004
            Case Else
                prod = 0
        End Select
        Return prod
    End Function

    Public Shared Function validateLicense(ByVal licenseCode, ByVal companyName, ByVal productName) As Object

        Dim i As Integer
        Dim prod As Integer = getProductComposite(productName)

        ' Adds the character code of each upper-cased company character, so "abc" and "ABC" give
        ' the same sum.
        For i = 0 To companyName.Length - 1
            prod = prod + Asc(companyName.Substring(i, 1).ToUpper)
        Next

        For i = 0 To licenseCode.Length - 1
            'code checks if we have a numeric caracter have to do it to bypass 
            ' the dash character "-", which is nnot numeric 
            If (Asc(licenseCode.Substring(i, 1)) >= Asc("0") And Asc(licenseCode.Substring(i, 1)) <= Asc("9")) Then
                ' Only digits reach this line, and each one is added as its numeric value, so
                ' "12-3" adds 1+2+3=6.
                prod = prod + licenseCode.Substring(i, 1)
            End If
        Next

        ' The license is accepted only when the total is a multiple of 7. For example, base 1004
        ' plus company "AB" (65+66=131) gives 1135, which leaves 1.
        If prod Mod 7 = 0 Then
            Return True
        Else
            Return False
        End If

    End Function

    Public Shared Function getLicensedVersion()
        Dim regVerPath As String = "SOFTWARE\GarroZa\Selroro\"
        Dim regCompPath As String = "SOFTWARE\GarroZa\Selroro\"
        Dim regSerialPath As String = "SOFTWARE\GarroZa\Selroro\"
        Dim version As String = systemFunctions.RegValue(regVerPath, "SelroroVersion")
        Dim companyName As String = systemFunctions.RegValue(regCompPath, "CompanyName")
        Dim serialNumber As String = systemFunctions.RegValue(regSerialPath, "SerialNumber")

        ' All three values must be non-empty before the checksum runs; otherwise the free label is
        ' returned.
        If version <> "" And companyName <> "" And serialNumber <> "" Then
            If validateLicense(serialNumber, companyName, version) = True Then
                Return version
            Else
                Return "Selroro (Free Version)"
            End If
        Else
            Return "Selroro (Free Version)"
        End If
    End Function

    ''' <summary>
    ''' Uses the same reads and check as getLicensedVersion, but returns the company name, or ""
    ''' when a value is blank or the check fails.
    ''' </summary>
    Public Shared Function getLicensedCompany()
        Dim regVerPath As String = "SOFTWARE\GarroZa\Selroro\"
        Dim regCompPath As String = "SOFTWARE\GarroZa\Selroro\"
        Dim regSerialPath As String = "SOFTWARE\GarroZa\Selroro\"
        Dim version As String = systemFunctions.RegValue(regVerPath, "SelroroVersion")
        Dim companyName As String = systemFunctions.RegValue(regCompPath, "CompanyName")
        Dim serialNumber As String = systemFunctions.RegValue(regSerialPath, "SerialNumber")

        If version <> "" And companyName <> "" And serialNumber <> "" Then
            If validateLicense(serialNumber, companyName, version) = True Then
                Return companyName
            Else
                Return ""
            End If
        Else
            Return ""
        End If
    End Function

End Class
End Namespace

' Builds a machine-bound request code from WMI hardware identifiers and derives a license code
' from it, both kept in module-level fields. GetRequestCode_HS3DPL must run first, because
' Produce_License_Code_for_HS3DPL reads only RequestCode_HS3DPL and writes LicenseCode_HS3DPL for
' callers to compare.
Imports System.Management

Module HS3DPL_Pass
    Public RequestCode_HS3DPL As String
    Public LicenseCode_HS3DPL As String
Public Sub GetRequestCode_HS3DPL()
        Dim requestcode As String
        Dim myCPUID As String
        Dim myMB As String

        Dim objMOS As ManagementObjectSearcher = New ManagementObjectSearcher("select * from Win32_processor")
        Dim Index_CPU As Integer = 0
        ' With several processors, each pass overwrites myCPUID, so the last one enumerated is
        ' kept; the baseboard loop works the same way.
        For Each objMOC As ManagementBaseObject In objMOS.Get()
            myCPUID = objMOC("processorId")
            Index_CPU = Index_CPU + 1
        Next
        Dim objMOS_MB As ManagementObjectSearcher = New ManagementObjectSearcher("select * from Win32_BaseBoard")
        Dim Index_MB As Integer = 0
        For Each objMO As ManagementBaseObject In objMOS_MB.Get()
            myMB = objMO("SerialNumber")
            Index_MB = Index_MB + 1
        Next
        requestcode = Trim(myCPUID.ToString) & Trim(myMB.ToString)
        RequestCode_HS3DPL = "HS00233DPL" & requestcode
    End Sub
    Sub Produce_License_Code_for_HS3DPL()
        Dim str1 As String
        Dim strLenth As Integer
        Dim jihe() As Decimal
        Dim zimu As Char()
        Dim moshu1 As String
        Dim moshu As Integer
        Dim sheng() As Integer
        Dim shengyuzigfu() As String
        Dim str2 As String
        Dim licens As String
        str1 = RequestCode_HS3DPL
        strLenth = System.Text.Encoding.ASCII.GetByteCount(str1)
        ReDim jihe(strLenth)
        For num = 0 To strLenth - 1
            jihe(num) = Convert.ToDecimal(System.Text.Encoding.ASCII.GetBytes(str1)(num))
        Next
        zimu = str1.ToCharArray
        Try
            ' Indexes 2 to 5 fall inside the fixed prefix set in GetRequestCode_HS3DPL. A short or
            ' non-numeric request code lands in the Catch and leaves LicenseCode_HS3DPL unchanged.
            moshu1 = zimu(2) & zimu(3) & zimu(4) & zimu(5)
            moshu = Convert.ToInt32(moshu1)

        Catch
            MsgBox("Please Check Request Code", MsgBoxStyle.Critical)
            Return
        End Try
        ReDim sheng(strLenth)
        ReDim shengyuzigfu(strLenth)
        For num = 0 To strLenth - 1
            ' Each value mixes the byte at num with the byte mirrored from the end.
            sheng(num) = (moshu * Convert.ToInt32(jihe(num)) + (num + strLenth)) + (num * moshu) + Convert.ToInt32(jihe(strLenth - 1 - num))
            If sheng(num) > 4095 Then
                ' Folding by 4000 keeps the value at or below 4095, so its hex form has at most
                ' three digits; 9000 becomes 5000, then 1000, written as 3e8.
                Do While sheng(num) > 4095
                    sheng(num) = sheng(num) - 4000
                Loop
            End If

            shengyuzigfu(num) = Convert.ToString(Convert.ToInt32(sheng(num)), 16)
        Next
        str2 = "HS" & moshu1
        For num = 0 To strLenth - 1
            str2 = str2 + shengyuzigfu(num)
        Next
        licens = Trim(str2)
        If licens.Length > 60 Then
            licens = Mid(licens, 1, 60)
        End If
        ' UCase turns the lowercase hex digits into capitals, so a stored license must match in
        ' that case.
        licens = UCase(licens)
        LicenseCode_HS3DPL = licens
    End Sub
End Module

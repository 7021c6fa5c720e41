' Does the host accounting program's part, as it would through COM: sets the export folder,
' prepares the browser driver, gets the login captcha, signs in and runs ProcessFunctions for each
' line of p_ICol items (separated by |) until an empty line.
' Arguments: browser (1 Chrome, 2 Edge), the gateway URL.
Imports System.IO

''' <summary>
''' Runs one session against a single BusyLib instance, calling it in this order: export folder,
''' prerequisite check with the settings collection, captcha, login, then ProcessFunctions once per
''' input line with the cookies the login filled, and finally CloseDriver. Each failed step prints
''' its message and returns exit code 1, and a finished run returns 0.
''' </summary>
Module Host
    Function Main(args As String()) As Integer
        ' CInt throws on a first argument that is not a number, which ends the program before any
        ' library call.
        Dim browser = If(args.Length > 0, CInt(args(0)), 1)
        Dim gwsUrl = If(args.Length > 1, args(1), "http://127.0.0.1:18080/GWSServices.ashx?")
        Dim exportFolder = Path.Combine(Environment.CurrentDirectory, "export")
        Directory.CreateDirectory(exportFolder)
        ' The file is read from the program's own folder, not the working folder used for export,
        ' and a missing file throws here.
        Dim appDetails = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "app-details.json"))

        Dim busy As New GarroNia.BusyLib()
        busy.SetAppPathForExport(exportFolder, False, True)
        Dim iCol As New Collection()
        ' With the empty first entry, the browser, gateway URL and app details sit at positions 2,
        ' 3 and 4 of the one-based Collection.
        For Each item In New Object() {"", browser, gwsUrl, appDetails}
            iCol.Add(item)
        Next
        Dim errMsg As String = "", errCode As Integer
        If Not busy.Chk4Prerequisite(iCol, errMsg, errCode) Then
            Console.WriteLine("Chk4Prerequisite failed (" & errCode & "): " & errMsg)
            Return 1
        End If
        Console.WriteLine("Chk4Prerequisite: the browser driver is ready")

        Dim captcha As Object = Nothing
        If Not busy.GetCaptcha(captcha, errMsg, errCode, iCol) Then
            Console.WriteLine("GetCaptcha returned False: " & errMsg)
            Return 1
        End If
        File.WriteAllBytes(Path.Combine(exportFolder, "captcha.jpg"), CType(captcha, Byte()))
        Console.WriteLine("Captcha saved to " & Path.Combine(exportFolder, "captcha.jpg"))
        Dim login As New Collection()
        For Each prompt In {"User", "Password", "Captcha"}
            Console.Write(prompt & ": ")
            login.Add(Console.ReadLine())
        Next
        Dim cookies As Object = Nothing
        If Not busy.LoginToGSTPortal(login, cookies, errMsg) Then
            Console.WriteLine("LoginToGSTPortal returned False: " & errMsg)
            busy.CloseDriver()
            Return 1
        End If
        Console.WriteLine("Signed in. Enter p_ICol items separated by |, an empty line to end.")
        Do
            Dim line = Console.ReadLine()
            ' ReadLine gives Nothing at the end of input, and IsNullOrEmpty treats that as the end
            ' too, so piped input also stops the loop.
            If String.IsNullOrEmpty(line) Then Exit Do
            Dim items As New Collection()
            ' Split keeps empty parts, so "a||b" gives three items with an empty second one.
            For Each part In line.Split("|"c)
                items.Add(part)
            Next
            Dim oCol As Object = New Collection()
            Console.WriteLine("ProcessFunctions: " & busy.ProcessFunctions(cookies, items, oCol))
            If oCol IsNot Nothing Then
                For Each item In oCol
                    Console.WriteLine("  " & Convert.ToString(item))
                Next
            End If
        Loop
        busy.CloseDriver()
        Return 0
    End Function
End Module

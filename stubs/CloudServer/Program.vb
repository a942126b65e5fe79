' Stand-in for the cloud backup server that JboxSyncResident.vb posts to (POST /Sync/).
' One account (--LicenseKey, --Password); backup files are kept in the folder --Store.
' - sid/spw not the account: "Auth Error 001" (the program's proxy tests post sid=TEST for this answer).
' - FileSendList: "New Upload N:NAME<BR>" for the first listed file not held with that date.
' - a file part "FileName": Mode ALL or DIV pieces (FilePos, SizeDiv, FileSize under one SyncGuid),
'   written at their positions; the file is kept under its name with FileDate once all FileSize bytes came.
Module Program
    Const DateFormat As String = "yyyy/MM/dd HH:mm:ss"

    Sub Main(args As String())
        Dim builder = WebApplication.CreateBuilder(args)
        builder.WebHost.ConfigureKestrel(Sub(k) k.Limits.MaxRequestBodySize = Nothing)
        Dim app = builder.Build()
        Dim licenseKey As String = app.Configuration("LicenseKey")
        Dim password As String = app.Configuration("Password")
        Dim store As String = Path.GetFullPath(app.Configuration("Store"))
        Dim parts As String = Path.Combine(store, ".parts")
        Directory.CreateDirectory(parts)
        Dim received As New Dictionary(Of String, Long)

        app.MapPost("/Sync/",
            Async Function(ctx As HttpContext) As Task
                Dim form = Await ctx.Request.ReadFormAsync()
                If form("sid").ToString() <> licenseKey OrElse form("spw").ToString() <> password Then
                    Await ctx.Response.WriteAsync("Auth Error 001")
                    Return
                End If

                Dim upload = form.Files("FileName")
                If upload IsNot Nothing Then
                    Dim name = Path.GetFileName(upload.FileName)
                    Dim fileSize = CLng(form("FileSize").ToString())
                    Dim partPath = Path.Combine(parts, form("SyncGuid").ToString() & "_" & name)
                    Using fs As New FileStream(partPath, FileMode.OpenOrCreate, FileAccess.Write)
                        fs.Seek(CLng(form("FilePos").ToString()), SeekOrigin.Begin)
                        Await upload.CopyToAsync(fs)
                    End Using
                    Dim total As Long
                    SyncLock received
                        received.TryGetValue(partPath, total)
                        total += upload.Length
                        If total >= fileSize Then received.Remove(partPath) Else received(partPath) = total
                    End SyncLock
                    If total >= fileSize Then
                        Dim target = Path.Combine(store, name)
                        File.Move(partPath, target, True)
                        File.SetLastWriteTime(target, DateTime.ParseExact(form("FileDate").ToString(), DateFormat, Nothing))
                        Await ctx.Response.WriteAsync("Upload OK " & name & "<BR>")
                    Else
                        Await ctx.Response.WriteAsync("Upload Part " & name & " " & total & "/" & fileSize & "<BR>")
                    End If
                    Return
                End If

                ' FileSendList: vbTab & number & vbTab & name & vbTab & date, repeated
                Dim list = form("FileSendList").ToString().Split(ControlChars.Tab)
                For i = 1 To list.Length - 3 Step 3
                    Dim held = Path.Combine(store, Path.GetFileName(list(i + 1)))
                    If Not File.Exists(held) OrElse File.GetLastWriteTime(held).ToString(DateFormat) <> list(i + 2) Then
                        Await ctx.Response.WriteAsync("New Upload " & list(i) & ":" & list(i + 1) & "<BR>")
                        Return
                    End If
                Next
                Await ctx.Response.WriteAsync("Sync OK<BR>")
            End Function)

        app.Run()
    End Sub
End Module

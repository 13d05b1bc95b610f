' Scans the application folder for *.cmpmx files. Each file is a plain-text mail job: lines tagged
' ##NAME: carry the recipients, sender, SMTP server, port, credentials and subject, and untagged
' lines form the body. Main reads each file into the module-level fields, which ResetForNext
' clears before every file. It then sends one message per valid recipient through EmailThis and
' moves the file into the HISTORY folder. A file that has recipients but lacks another setting is
' moved with an INVALID- prefix, and a file with no ##NOTIFY line stays where it is. WriteToLog
' appends every step to a log beside the executable, and LogManagement rotates that log into
' HISTORY, naming it with the digits from TimeStamp.
Imports System.IO
Imports System.Net
Imports System.Net.Mail
Imports System.Text.RegularExpressions

Module cmpLanreRo
    Dim APP_VER = My.Application.Info.Version.ToString
    Dim APP_NAME = My.Application.Info.ProductName

    ''' <summary>
    ''' Main uses this only to decide whether the HISTORY folder has to be created.
    ''' </summary>
    Dim bogDoesHistoryFolderExist As Boolean = False

    'All variables used in this module for processing cmpmx files.
    Dim stgFILTER As String = "*.cmpmx"
    Dim stgAPPPATH As String = My.Application.Info.DirectoryPath
    Dim stgHISTORYPATH As String = stgAPPPATH & "\LanreRo-HISTORY"
    Dim stgCOMPANYNAME As String = Nothing
    ''' <summary>
    ''' Slot 0 is never filled. Recipients sit in 1..lngNOTIFYCOUNT, and each ##NOTIFY line grows
    ''' the array by one, so two recipients give an array of three.
    ''' </summary>
    Dim stgNOTIFY() As String
    Dim lngNOTIFYCOUNT As Long = 0
    Dim stgFROM As String = Nothing
    Dim stgSMTPSERVER As String = Nothing
    Dim stgSMTPPORT As String = Nothing
    Dim stgSMTPUSERNAME As String = Nothing
    Dim stgSMTPPASSWORD As String = Nothing
    Dim stgSUBJECT As String = Nothing
    Dim stgBODY As String = Nothing
    Dim stgHFN As String 'stgHFN = History File Name.  Is assembled as variable then file is move using this var
    ''' <summary>
    ''' Becomes True only when every required setting of the current file was found.
    ''' </summary>
    Dim bogGOODTOGO As Boolean = False

    Sub Main()

        ' This handler covers all of Main, including the file loop. Any error other than number 57
        ' is logged as fatal and ends the run, so the remaining files wait for the next run.
        On Error GoTo General

        ' The log rotation and both the sent and the invalid moves target this folder, so it must
        ' exist before them.
        bogDoesHistoryFolderExist = My.Computer.FileSystem.DirectoryExists(stgHISTORYPATH)
        If bogDoesHistoryFolderExist = False Then
            My.Computer.FileSystem.CreateDirectory(stgHISTORYPATH)
            Call WriteToLog("==================================================")
            Call WriteToLog("-- HISTORY folder created in application folder")
            Call WriteToLog("-- -- app folder: " & My.Application.Info.DirectoryPath)
            Call WriteToLog("==================================================")
        End If

        ' This runs after the folder check because the rotated log is moved into HISTORY.
        LogManagement()

        'HERE: Get file names of input files

        Dim InputFileLine As String
        Dim strFileName As String
        Dim lngInPosFN As Long
        Dim lngNotifyIdx As Long
        Dim lngCOUNTMESSAGE As Long = 0
        Dim lngCOUNTTO As Long = 0
        Dim lngCOUNTBADADDRESS As Long = 0

        ' Only the top level of the executable's folder is searched, and only names matching
        ' stgFILTER are returned.
        For Each strFileName In My.Computer.FileSystem.GetFiles(My.Application.Info.DirectoryPath, FileIO.SearchOption.SearchTopLevelOnly, stgFILTER)

            ' The fields are module-level, so without this reset a setting from the previous file
            ' would fill a gap in this one.
            Call ResetForNext()

            Call WriteToLog("-- File: " & strFileName)
            ' GetFiles returns full paths, so the last separator of this platform ("\" on Windows)
            ' separates the bare file name used in HISTORY.
            For lngInPosFN = Len(strFileName) To 1 Step -1
                If Mid(strFileName, lngInPosFN, 1) = Path.DirectorySeparatorChar Then
                    ' For example, "C:\app\job1.cmpmx" has its last separator at position 7, so
                    ' the 10 characters from position 8 give "job1.cmpmx".
                    stgHFN = Mid(strFileName, lngInPosFN + 1, Len(strFileName) - lngInPosFN)
                    Exit For
                End If
            Next lngInPosFN

            Call WriteToLog("==================================================")
            Call WriteToLog("-- File name extracted: [" & stgHFN & "]")

            ' Handle 42 is fixed; the error handler closes the same number if a failure happens
            ' mid-parse.
            FileOpen(42, strFileName, OpenMode.Input, OpenAccess.Read, OpenShare.Shared)
            Do Until EOF(42)

                InputFileLine = LineInput(42)

                ' A leading UTF-8 byte-order mark is cut off each line, so a tag on the first line
                ' still matches: the literal is the mark as Windows-1252 decodes it, ChrW(&HFEFF) as
                ' UTF-8 does (the reader under Mono, whatever LANG says).
                If Left(InputFileLine, Len("ï»¿")) = "ï»¿" Then
                    InputFileLine = Right(InputFileLine, Len(InputFileLine) - Len("ï»¿"))
                End If
                If Left(InputFileLine, 1) = ChrW(&HFEFF) Then
                    InputFileLine = Mid(InputFileLine, 2)
                End If

                ' Trimming after the byte-order mark is removed lets indented tags match. Tag
                ' tests use UCase, so tags are case-insensitive while their values keep their
                ' case. A repeated tag overwrites the earlier value, except ##NOTIFY, which
                ' accumulates.
                InputFileLine = Trim(InputFileLine)

                If UCase(Left(InputFileLine, Len("##COMPANYNAME:"))) = "##COMPANYNAME:" Then
                    stgCOMPANYNAME = Right(InputFileLine, Len(InputFileLine) - Len("##COMPANYNAME:"))
                End If

                If UCase(Left(InputFileLine, Len("##NOTIFY:"))) = "##NOTIFY:" Then
                    lngNOTIFYCOUNT = lngNOTIFYCOUNT + 1
                    ReDim Preserve stgNOTIFY(lngNOTIFYCOUNT)
                    stgNOTIFY(lngNOTIFYCOUNT) = Right(InputFileLine, Len(InputFileLine) - Len("##NOTIFY:"))
                    stgNOTIFY(lngNOTIFYCOUNT) = Trim(stgNOTIFY(lngNOTIFYCOUNT))
                End If

                If UCase(Left(InputFileLine, Len("##FROM:"))) = "##FROM:" Then
                    stgFROM = Right(InputFileLine, Len(InputFileLine) - Len("##FROM:"))
                    stgFROM = Trim(stgFROM)
                End If

                If UCase(Left(InputFileLine, Len("##SMTPSERVER:"))) = "##SMTPSERVER:" Then
                    stgSMTPSERVER = Right(InputFileLine, Len(InputFileLine) - Len("##SMTPSERVER:"))
                    stgSMTPSERVER = Trim(stgSMTPSERVER)
                End If

                If UCase(Left(InputFileLine, Len("##SMTPPORT:"))) = "##SMTPPORT:" Then
                    stgSMTPPORT = Right(InputFileLine, Len(InputFileLine) - Len("##SMTPPORT:"))
                    stgSMTPPORT = Trim(stgSMTPPORT)
                End If

                If UCase(Left(InputFileLine, Len("##SMTPUSERNAME:"))) = "##SMTPUSERNAME:" Then
                    stgSMTPUSERNAME = Right(InputFileLine, Len(InputFileLine) - Len("##SMTPUSERNAME:"))
                    stgSMTPUSERNAME = Trim(stgSMTPUSERNAME)
                End If

                If UCase(Left(InputFileLine, Len("##SMTPPASSWORD:"))) = "##SMTPPASSWORD:" Then
                    stgSMTPPASSWORD = Right(InputFileLine, Len(InputFileLine) - Len("##SMTPPASSWORD:"))
                    stgSMTPPASSWORD = Trim(stgSMTPPASSWORD)
                End If

                If UCase(Left(InputFileLine, Len("##SUBJECT:"))) = "##SUBJECT:" Then
                    stgSUBJECT = Right(InputFileLine, Len(InputFileLine) - Len("##SUBJECT:"))
                    stgSUBJECT = Trim(stgSUBJECT)
                End If

                ' Any line not starting with "##" becomes a body line ending in CRLF, and empty
                ' lines are kept as blank lines. Lines starting with an unknown "##" tag are
                ' dropped. Because of the Trim above, indentation in the body is lost.
                If Left(InputFileLine, 2) <> "##" Then
                    If InputFileLine <> " " Then
                        stgBODY = stgBODY & InputFileLine & vbCrLf
                    Else
                        stgBODY = stgBODY & vbCrLf
                    End If
                End If

            Loop

            FileClose(42)

            Call WriteToLog("-- File parsed")

            bogGOODTOGO = False
            ' The fields start at "" after ResetForNext, so these tests catch tags that are absent
            ' or have empty values. A body of a single blank line still counts as present, because
            ' it holds a CRLF.
            If lngNOTIFYCOUNT >= 1 And _
                stgFROM <> "" And _
                stgSMTPSERVER <> "" And _
                stgSMTPPORT <> "" And _
                stgSMTPUSERNAME <> "" And _
                stgSMTPPASSWORD <> "" And _
                stgSUBJECT <> "" And _
                stgBODY <> "" Then

                'HERE: Send email

                bogGOODTOGO = True
                ' This counts complete files, not messages actually delivered.
                lngCOUNTMESSAGE = lngCOUNTMESSAGE + 1
                Call WriteToLog("-- MSG SMTP SERVER: " & stgSMTPSERVER)
                Call WriteToLog("-- MSG SMTP PORT: " & stgSMTPPORT)
                Call WriteToLog("-- MSG SMTP UN/PW: [ see source cmpmx file ]")
                Call WriteToLog("-- MSG FROM: " & stgFROM)
                For lngNotifyIdx = 1 To lngNOTIFYCOUNT
                    Call WriteToLog("-- MSG TO: " & stgNOTIFY(lngNotifyIdx))
                Next
                Call WriteToLog("-- SUBJECT: " & stgSUBJECT)
                Call WriteToLog("-- LENGTH OF BODY: " & Len(stgBODY) & " characters")

                ' Each recipient gets a separate message. A failed send is logged inside EmailThis
                ' and does not stop the loop, so the file is moved to HISTORY even when no
                ' recipient received mail.
                For lngNotifyIdx = 1 To lngNOTIFYCOUNT
                    If IsEmailValid(stgNOTIFY(lngNotifyIdx)) = True Then
                        lngCOUNTTO = lngCOUNTTO + 1
                        Call WriteToLog("-- All tests passed.  Send email to " & stgNOTIFY(lngNotifyIdx))
                        Call EmailThis(stgNOTIFY(lngNotifyIdx), stgFROM, stgSUBJECT, stgBODY)
                    Else
                        lngCOUNTBADADDRESS = lngCOUNTBADADDRESS + 1
                        Call WriteToLog("-- Recipent address failed validation and was skipped for " & stgNOTIFY(lngNotifyIdx))
                    End If
                Next

                'HERE: Move file to HISTORY folder.

                File.Move(strFileName, stgHISTORYPATH & "\" & stgHFN)
                Call WriteToLog("-- [" & stgHFN & "] email moved to HISTORY")

                Call WriteToLog("==================================================")

            Else

                'HERE: If lngNOTIFYCOUNT>0 and bogGOODTOGO=false then there are missing elements past this point

                If lngNOTIFYCOUNT > 0 And bogGOODTOGO = False Then
                    Call WriteToLog("-- All necessary elements to send an email are not present in: " & stgHFN)
                    Call WriteToLog("-- The file is invalid.  It will be moved to HISTORY and renamed indicating invalid")
                    ' The prefix goes into stgHFN, so the error handler replaces an older INVALID file
                    ' of the same name, not a sent one.
                    stgHFN = "INVALID-" & stgHFN
                    File.Move(strFileName, stgHISTORYPATH & "\" & stgHFN)
                    Call WriteToLog("==================================================")
                End If

            End If

        Next

        ' The totals are logged only when at least one complete file was found; both paths end at
        ' the same Exit Sub.
        If lngCOUNTMESSAGE > 0 Then

            WriteToLog("== Messages Found:" & lngCOUNTMESSAGE)
            WriteToLog("== Recipients: " & lngCOUNTTO)
            WriteToLog("== Bad Addresses: " & lngCOUNTBADADDRESS)
            WriteToLog("==================================================")

        Else

            GoTo PeaceOut

        End If

    PeaceOut:

        Exit Sub

    General:

        ' For error number 57, the handler deletes the HISTORY file that has the current stgHFN
        ' name, and Resume re-runs the statement that raised the error, which is normally the
        ' File.Move into HISTORY.
        Select Case Err.Number
            Case 57
                Err.Clear()
                File.Delete(stgHISTORYPATH & "\" & stgHFN)
                Resume
            Case Else
                'Nothing
        End Select

        Call WriteToLog("!! !! Err #" & Err.Number & " --Desc: " & Err.Description)
        Call WriteToLog("!! !! This error is fatal.. This application will now terminate!")
        Call WriteToLog("==================================================")
        Call WriteToLog("=====================..FATAL..ERROR..")
        Err.Clear()
        ' Closes the input file in case the error happened while it was being read.
        FileClose(42)
        GoTo PeaceOut

    End Sub

    ''' <summary>
    ''' Appends one line per call, stamped with Now() in the current culture's format. The log file
    ''' is created on the first write.
    ''' </summary>
    Sub WriteToLog(ByVal msg As String)
        Dim sFile As String
        sFile = My.Application.Info.DirectoryPath & "\cmpLanreRo.log"
        My.Computer.FileSystem.WriteAllText(sFile, Now() & " :: " & msg & ControlChars.NewLine, True)
    End Sub

    Sub ResetForNext()

        stgCOMPANYNAME = ""
        ' Discards the previous file's recipients, leaving only the unused slot 0.
        ReDim stgNOTIFY(0)
        lngNOTIFYCOUNT = 0
        stgFROM = ""
        stgSMTPSERVER = ""
        stgSMTPPORT = ""
        stgSMTPUSERNAME = ""
        stgSMTPPASSWORD = ""
        stgSUBJECT = ""
        stgBODY = ""

    End Sub

    ''' <summary>
    ''' The server, port and credentials come from the module fields set by Main's parse, and the
    ''' parameters supply only the message. The port string is converted implicitly when the client
    ''' is built, so a non-numeric ##SMTPPORT value raises an error that lands in the handler below.
    ''' Every error is logged and cleared, so the caller moves on to the next recipient.
    ''' </summary>
    Sub EmailThis(ByVal stpTO As String, _
           ByVal stpFROM As String, _
           ByVal stpSUBJECT As String, _
           ByVal stpBODY As String)

        On Error GoTo EMAILTHISERROR

        Dim smtpClient As New System.Net.Mail.SmtpClient(stgSMTPSERVER, stgSMTPPORT)
        Dim msg As New System.Net.Mail.MailMessage(stpFROM, stpTO, stpSUBJECT, stpBODY)

        With smtpClient
            .Credentials = New System.Net.NetworkCredential(stgSMTPUSERNAME, stgSMTPPASSWORD)
            .DeliveryMethod = SmtpDeliveryMethod.Network
        End With

        With msg
            .IsBodyHtml = False
        End With

        smtpClient.Send(msg)
        msg.Dispose()
        smtpClient.Dispose()

        Exit Sub

EMAILTHISERROR:

        Call WriteToLog("-- ERROR IN SUB [EmailThis] " & _
            "-Error #" & Err.Number & " --Desc: " & Err.Description)
        Err.Clear()

    End Sub

    Function IsEmailValid(ByVal emailAddress As String) As Boolean
        Dim pattern As String = "^[a-zA-Z][\w\.-]*[a-zA-Z0-9]@[a-zA-Z0-9][\w\.-]*[a-zA-Z0-9]\.[a-zA-Z][a-zA-Z\.]*[a-zA-Z]$"

        If Regex.IsMatch(emailAddress, pattern) Then
            Return True
        Else
            Return False
        End If

    End Function

    Sub LogManagement()

        Dim stgCMPMXLOG As String = My.Application.Info.DirectoryPath & "\cmpLanreRo.log"
        If My.Computer.FileSystem.FileExists(stgCMPMXLOG) Then
            ' 5242880 bytes is 5 × 1024 × 1024. The size is checked once at start-up, so the log
            ' can grow past this limit during a run.
            If My.Computer.FileSystem.GetFileInfo(stgCMPMXLOG).Length > 5242880 Then
                File.Move(stgCMPMXLOG, stgHISTORYPATH & "\cmpLanreRo-Log-" & TimeStamp() & ".txt")
            End If
        End If

    End Sub

    Function TimeStamp() As String

        'Goal... turn now() into a time stamp for mailbox movements and renaming of after process move.
        'variables and constants
        Dim strInputString As String
        Dim strReturnString As String = ""
        Dim styInCount As Integer

        ' Now() is turned into a string in the current culture's format, so the length and order
        ' of the digits depend on that culture.
        strInputString = Now()

        For styInCount = 1 To Len(strInputString)
            ' Only characters with codes 48 to 57 (the digits 0 to 9) are kept, so a time part
            ' like "12:05:09" contributes "120509".
            If Asc(Mid(strInputString, styInCount, 1)) >= 48 And Asc(Mid(strInputString, styInCount, 1)) <= 57 Then
                strReturnString = strReturnString & Mid(strInputString, styInCount, 1)
            End If
        Next

        TimeStamp = strReturnString

    End Function

End Module

Imports PWID.Enumerations
Imports PWUtil5

Friend Module modMessage

    ' Constants for the messagenumber
    Public Const MSG_INV_FILE_VERSION As Integer = 700
    Public Const MSG_FILE_OPEN_ERROR As Integer = 701
    Public Const MSG_FILE_NOT_EXIST As Integer = 702
    Public Const MSG_FILE_IN_USE_ERROR As Integer = 703
    Public Const MSG_OVERWRITE_EXISTING_NOT_ALLOWED As Integer = 704
    Public Const MSG_FILESAVE_ERR As Short = 706


    ' FB 1602 DB: No displaying of message "save now" when func. deactivated
    Public NoWarningCol As New Collection


    ''' <summary>
    ''' Walks ids 1 to 2000 and hands each resolved message to the language object as its default.
    ''' The returned string is discarded.
    ''' </summary>
    Public Sub PrintLangFile()

        Dim LNum As Short
        Dim msg As String
        'ohne Prozedur

        For LNum = 1 To 2000
            msg = GetMessage(LNum)
            ' Str puts a leading space before positive numbers and LTrim removes it, so id 701
            ' becomes key "701". Only ids that have text are passed, with that text as the
            ' default.
            If msg <> "" Then MainLanguage.GetString("Errors", LTrim(Str(LNum)), msg)
        Next

    End Sub

    ''' <summary>
    ''' Language file text wins, and the German defaults below apply only when it has no entry. Ids
    ''' with neither give an empty text before filling.
    ''' </summary>
    Public Function GetMessage(ByVal id As Integer, Optional ByVal fstr As String = "") As String

        Dim msg As String

        'First gets nessesary message out of the language file.
        ' If there isn´t any message in the lang-file, there is one default handled in this function.
        msg = MainLanguage.GetString("Errors", LTrim(Str(id)), "")

        If msg = "" Then
            Select Case id

                Case MSG_INV_FILE_VERSION
                    'Die Datendatei <%s> wurde mit einer alten Version von PACTware erstellt.\nSie kann mit dieser Version des Programms nicht geladen werden!%n%n"
                    msg = "Die Datendatei wurde mit einer alten Version von PACTware erstellt.\nSie kann mit dieser Version des Programms nicht geladen werden!"

                    '704 Mit dieser Benutzerrolle dürfen Sie bestehende Dateien nicht überschreiben!
                Case MSG_OVERWRITE_EXISTING_NOT_ALLOWED
                    msg = "Mit dieser Benutzerrolle dürfen Sie bestehende Dateien nicht überschreiben!"
                    '706 Beim Schreiben der Datendatei <%s> ist ein Fehler aufgetreten:\n%s
                Case MSG_FILESAVE_ERR
                    'Beim Schreiben der Datendatei <%s> ist ein Fehler aufgetreten:\n%s
                    msg = "Beim Schreiben der Datendatei ist ein Fehler aufgetreten:\n\n%s"
                Case MSG_FILE_OPEN_ERROR
                    'Beim Öffnen der Datendatei <%s> ist ein Fehler aufgetreten:\n%s
                    msg = "Beim Öffnen der Datendatei ist ein Fehler aufgetreten:\n\n%s"
                    'ohne Prozedur
                Case MSG_FILE_NOT_EXIST
                    'Die Datei <%s> konnte nicht gefunden werden.
                    msg = "Die Datei <%s> konnte nicht gefunden werden."

                Case MSG_FILE_IN_USE_ERROR
                    'Die Datei <%s> kann nicht geöffnet werden, weil sie von einem anderen Prozess verwendet wird.
                    msg = "Die Datei <%s> kann nicht geöffnet werden, weil sie von einem anderen Prozess verwendet wird."

                ' Unknown ids leave msg empty, and ShowMessage checks for that.
                Case Else

            End Select
        End If

        msg = clsStringUtil.FillString(msg, fstr)

        'Format the Output
        msg = clsStringUtil.FormatString(msg)

        GetMessage = msg

    End Function

    Public Function ShowMessage(ByRef id As Short, Optional ByRef buttons As PACTwareEnumMessageTypes = PACTwareEnumMessageTypes.MessageButtonsOk, Optional ByRef helpid As Long = 0, Optional ByRef fstr As String = "") As PACTwareEnumMessageReturn

        Dim sCaption As String
        Dim msg As String

        sCaption = MainLanguage.GetString("frmMessage", "frmMessage", "PACTware")

        'Load the Message
        msg = GetMessage(id, fstr)

        ' The fallback text ends with the number. Str keeps a leading space, so id 705 appends "
        ' 705".
        If msg = "" Then
            msg = MainLanguage.GetString("Errors", "Default", "Programmfehler! Fehlernummer")
            msg = msg & Str(id)
        End If


        ' Returns the host's result for the button the user pressed.
        ShowMessage = AsyncActionHelper.ShowMessageBox(PWPOUiKernel, Nothing, msg, sCaption, buttons)


    End Function

End Module

Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices
Namespace PrideVio
Module translate

    Dim langid As Long
    Dim langidread As Boolean
    Public maxlangid As Long

    Dim translator As Object
    Dim translatorloaded As Boolean
    Dim translateit_cache As String
    Dim translateit_orig As String
    Dim unload_translatorLock As String
    Dim MaxIteration As Integer = 0
    Dim CanTranslate As Boolean = True

    Dim LastTransLate As String = ""
    Dim LastTransLateResult As String = ""

    ''' <summary>
    ''' Resets both result caches and the component's own cache, then reloads the component. Setting
    ''' langid to -1 puts it outside 2..10, so the next get_language reads it again.
    ''' </summary>
    Public Sub emptyCache()
        On Error Resume Next
        translateit_cache = ""
        translateit_orig = ""
        LastTransLate = ""
        LastTransLateResult = ""
        translator.ClearCache()
        unload_translator()
        langid = -1
        langidread = False
        translatorloaded = load_translator()
        Err.Clear()
    End Sub

    Function load_translator() As Boolean
        ' Calls on the late-bound translator raise errors when it is Nothing or not registered.
        ' Resume Next plus the Err.Number checks turn those errors into "not loaded".
        On Error Resume Next
        Dim commondir As String
        If CanTranslate = True Then
            Err.Clear()
            ' Counts as loaded only if info is above zero and reading it raised no error.
            If translator.info > 0 Then
                If Err.Number = 0 Then
                    translatorloaded = True
                Else
                    translatorloaded = False
                End If
            Else
                translatorloaded = False
            End If
            If Not translatorloaded Then
                Err.Clear()
                If translator.info > 0 Then
                    If Err.Number = 0 Then
                        translator = Nothing
                    End If
                End If
                Err.Clear()
                ' If creation fails, the DLL is registered from the common directory and creation
                ' is tried exactly once more.
                translator = regi.Create_COMObject("SelravioTranslator.Language", False, "", "")
                If Err.Number Then
                    commondir = regi.get_commondir()
                    If commondir <> "" Then
                        If Microsoft.VisualBasic.Right(commondir, 1) <> "\" Then
                            commondir = commondir & "\"
                        End If
                        commondir = commondir & "SelravioTranslator.dll"
                        regi.regsvr32(commondir, True)
                        Err.Clear()
                        translator = Nothing
                        Err.Clear()
                        translator = regi.Create_COMObject("SelravioTranslator.Language", False, "", "")
                    End If
                End If
                Err.Clear()
            End If
            Err.Clear()
            If translator.info > 0 Then
                If Err.Number = 0 Then
                    translatorloaded = True
                Else
                    translatorloaded = False
                End If
            Else
                translatorloaded = False
            End If
            load_translator = translatorloaded
        Else
            load_translator = False
        End If
        Err.Clear()
    End Function

    Sub unload_translator()
        On Error Resume Next
        ' The string flag stops a nested call from releasing the component a second time while the
        ' first release is still running.
        If Not unload_translatorLock = "true" Then
            unload_translatorLock = "true"
            If translatorloaded Then
                Err.Clear()
                If translator.info > 0 Then
                    If Err.Number = 0 Then
                        translator = Nothing
                    End If
                End If
                Err.Clear()
                translatorloaded = False
            End If
            unload_translatorLock = ""
        End If
        Err.Clear()
    End Sub

    Function get_language() As Long
        On Error Resume Next
        langidread = True
        ' Only ids from 2 to 10 are kept. Any other value, including the -1 set by emptyCache, is
        ' read again.
        If (langid < 2 Or langid > 10) Then
            langid = regi.get_language()
        End If
        ' A value of "0" under either HKCU or HKLM forces language 0, overriding the detected id.
        If langid Then
            If regi.RegRead("HKCU\Software\Selravio\pdf\language") = "0" Then
                langid = 0
            End If
        End If
        If langid Then
            If regi.RegRead("HKLM\Software\Selravio\pdf\language") = "0" Then
                langid = 0
            End If
        End If
        get_language = langid
        Err.Clear()
    End Function

    Function translateit_en(ByVal origstring As String) As String
        On Error Resume Next
        translateit_en = origstring
        If load_translator() Then
            translateit_en = translator.translateit_en(origstring).ToString
            If translateit_en = "" Then
                translateit_en = origstring
            End If
            If translateit_en <> "" Then
                If InStr(translateit_en, "@@vbcrlf@@") > 0 Then
                    translateit_en = Replace(translateit_en, "@@vbcrlf@@", vbCrLf)
                End If
                If InStr(translateit_en, vbTab) > 0 Then
                    translateit_en = Replace(translateit_en, "@@vbcrlf@@", vbCrLf)
                End If
            End If
        End If
        Err.Clear()

    End Function

    Function translateit(ByVal origstring As String) As String
        On Error Resume Next
        ' A one-entry cache checked before CanTranslate. An empty source or an empty result is
        ' never served from here.
        If Not LastTransLate = "" And Not LastTransLateResult = "" Then
            If LastTransLate = origstring Then
                translateit = LastTransLateResult
                Exit Function
            End If
        End If
        If Not CanTranslate Then
            translateit = origstring
            Exit Function
        End If
        If load_translator() Then
            Err.Clear()

            ' A second one-entry cache, checked only once the component has loaded.
            If translateit_orig <> "" Then
                If translateit_orig = origstring And translateit_cache <> "" Then
                    translateit = translateit_cache
                    Exit Function
                End If
            End If

            translateit = translator.translateit(origstring).ToString
            If translateit = "" Then
                translateit = origstring
            End If
            ' An unchanged result for text with line breaks is retried with each CrLf sent as the
            ' "@@vbcrlf@@" marker.
            If translateit = origstring And InStr(origstring, vbCrLf) > 0 Then
                translateit = translator.translateit(Replace(origstring, vbCrLf, "@@vbcrlf@@"))
            End If
            If translateit = origstring And InStr(origstring, vbTab) > 0 Then
                ' Tabs are sent as the same marker, so a translation found this way comes back
                ' with line breaks where the tabs were.
                translateit = translator.translateit(Replace(origstring, vbTab, "@@vbcrlf@@"))
            End If

            If translateit = "" Then
                translateit = origstring
            End If

            ' Any error from the late-bound calls above falls back to the untranslated string.
            If Err.Number Then
                Err.Clear()
                translateit = origstring
            End If

            If translateit <> "" Then
                If InStr(translateit, "@@vbcrlf@@") > 0 Then
                    translateit = Replace(translateit, "@@vbcrlf@@", vbCrLf)
                End If
                If InStr(translateit, vbTab) > 0 Then
                    translateit = Replace(translateit, "@@vbcrlf@@", vbCrLf)
                End If

                translateit_cache = translateit
                translateit_orig = origstring

                LastTransLate = origstring
                LastTransLateResult = translateit_cache
            End If
        Else
            translateit = origstring
        End If
        Err.Clear()
    End Function

    Function translateit_pt(ByVal origstring As String) As String
        On Error Resume Next
        translateit_pt = origstring
        If load_translator() Then
            translateit_pt = translator.translateit_pt(origstring).ToString
            If translateit_pt = "" Then
                translateit_pt = origstring
            End If
        End If
        Err.Clear()
    End Function

    Sub TranslatItems(ByRef TranslateItem As Object)
        On Error Resume Next
        Dim itext As String
        If Not CanTranslate Then
            Exit Sub
        End If
        If load_translator() Then

            ' Depth counter. Every path reaches the decrement below, so adding an Exit between the
            ' two would leave the depth raised and block later submenus.
            MaxIteration = MaxIteration + 1

            Err.Clear()
            itext = TranslateItem.text
            If itext <> "" Then
                If Err.Number = 0 Then
                    TranslateItem.text = translateit(TranslateItem.text)
                End If
            End If

            Err.Clear()
            itext = TranslateItem.ToolTipText
            If itext <> "" Then
                If Err.Number = 0 Then
                    TranslateItem.ToolTipText = translateit(TranslateItem.ToolTipText)
                End If
            End If

            Err.Clear()

            ' The top call runs at 1, so levels down to 11 get their text translated and level 11
            ' does not descend further.
            If TranslateItem.HasDropDownItems = True And MaxIteration < 11 Then

                ' If reading HasDropDownItems raised an error, Resume Next enters this block. In
                ' that case the object is walked through Items instead.
                If Err.Number = 0 Then
                    For Each opt As Object In TranslateItem.DropDownItems
                        If Err.Number = 0 Then
                            Dim objopt As Object = CObj(opt)
                            TranslatItems(objopt)
                        Else
                            Exit For
                        End If
                    Next
                Else
                    Err.Clear()
                    For Each opt As Object In TranslateItem.Items
                        If Err.Number = 0 Then
                            Dim objopt As Object = CObj(opt)
                            TranslatItems(objopt)
                        Else
                            Exit For
                        End If
                    Next
                End If
            Else
                ' Containers with no drop-down, such as a strip, expose Items. If that property is
                ' missing, the loop exits on the error.
                If MaxIteration < 11 Then
                    Err.Clear()
                    For Each opt As Object In TranslateItem.Items
                        If Err.Number = 0 Then
                            Dim objopt As Object = CObj(opt)
                            TranslatItems(objopt)
                        Else
                            Exit For
                        End If
                    Next
                End If
            End If

            MaxIteration = MaxIteration - 1
        Else
            ' A failed load turns translation off for the rest of the run. translateit then
            ' returns its input unchanged.
            CanTranslate = False
            Exit Sub
        End If
        Err.Clear()
    End Sub
End Module
Class ConversionEventHandler
    Implements ITypeLibImporterNotifySink
    Sub ReportEvent(ByVal eventKind As ImporterEventKind, ByVal eventCode As Integer, ByVal eventMsg As String) Implements ITypeLibImporterNotifySink.ReportEvent
    End Sub
    ''' <summary>
    ''' Returns Nothing for every referenced type library, so this sink never supplies an assembly.
    ''' </summary>
    Function ResolveRef(ByVal typeLib As Object) As System.Reflection.Assembly Implements ITypeLibImporterNotifySink.ResolveRef
        Return Nothing
    End Function
End Class
End Namespace

' Extracts pieces of HTML by plain case-insensitive string search, with only tagCount parsing the
' markup through HtmlAgilityPack. findTag is the core: it locates an opening tag and passes the
' text from there to getTagData. getTagData cuts out the raw tag and reads name, id, value and
' class through findValueEndChar, comp2Val and cleanTagValue. findTag can then also capture the
' text up to the closing tag. getFormData, getControlValue and getFormControlValue chain findTag
' calls to read a form's inner HTML and then a control's value inside it, with positions following
' InStr/Mid 1-based rules where 0 means not found.
Imports HtmlAgilityPack

Public Class htmlParser
    ''' <summary>
    ''' Result holder; an attribute field stays Nothing when the attribute is absent, tagRaw runs
    ''' from the opening "&lt;" through the first "&gt;", and tagData is set only when findTag
    ''' searched for and found a closing tag.
    ''' </summary>
    Public Class htmlTag
        Public tagName As String
        Public tagID As String
        Public tagValue As String
        Public tagData As String
        Public tagClass As String
        Public tagRaw As String
    End Class

    ''' <summary>
    ''' Counts all elements named tag via the XPath "//" descendant search, returning 0 when none
    ''' match.
    ''' </summary>
    Public Function tagCount(html As String, ByVal tag As String) As Integer
        Dim cs As Integer = 0
        Dim doc As New HtmlDocument()
        doc.LoadHtml(html)
        Dim tagFound As HtmlNodeCollection = doc.DocumentNode.SelectNodes("//" & tag)
        If IsNothing(tagFound) = False Then
            cs = tagFound.Count
            ' Whenever a form with id searchForm exists anywhere in the page, one is taken off the
            ' count, whatever tag was asked for.
            If doc.DocumentNode.SelectSingleNode("//form[@id='searchForm']") IsNot Nothing Then
                cs = cs - 1
            End If
        End If
        Return cs
    End Function

    ''' <summary>
    ''' Trims and strips every single and double quote, which also removes the opening quote that
    ''' the callers' substrings include.
    ''' </summary>
    Private Function cleanTagValue(tv)
        Dim tag = Trim(tv)
        tag = Replace(tag, """", "")
        tag = Replace(tag, "'", "")
        cleanTagValue = tag
    End Function

    ''' <summary>
    ''' Returns the smaller of two positions while treating values of 0 or less as not found, e.g.
    ''' (5,3) gives 3, (5,0) gives 5, (0,7) gives 7 and (0,0) gives 0.
    ''' </summary>
    Private Function comp2Val(x1, x2) As Integer
        If x1 > 0 Then
            If x2 > 0 And x2 < x1 Then
                comp2Val = x2
            Else
                comp2Val = x1
            End If
        Else
            comp2Val = x2
        End If
    End Function

    ''' <summary>
    ''' Gives the earliest position at or after spos of a double quote, single quote or "&gt;", or 0
    ''' if none occurs.
    ''' </summary>
    Private Function findValueEndChar(htmldata, spos) As Integer
        Dim p1 = InStr(spos, htmldata, """", CompareMethod.Text)
        Dim p2 = InStr(spos, htmldata, "'", CompareMethod.Text)
        Dim p3 = InStr(spos, htmldata, ">", CompareMethod.Text)

        Dim pos As Integer = comp2Val(p1, p2)
        pos = comp2Val(pos, p3)

        Return pos
    End Function

    ''' <summary>
    ''' Reads one attribute from a raw tag; the leading space stops "data-name=" from matching
    ''' "name=". For `&lt;input value="abc"&gt;` fPos lands on the opening quote, ePos on the
    ''' closing one, Mid yields `"abc` and cleaning leaves abc. Returns "" when the attribute or its
    ''' end is not found.
    ''' </summary>
    Public Function getTagParam(ByVal tagRaw, ByVal param) As String
        Dim f = " " & param & "="
        Dim fPos As Integer = InStr(tagRaw, f, CompareMethod.Text)
        If fPos > 0 Then
            fPos = fPos + f.length
            ' Starting one past fPos skips the opening quote so it is not taken as the value's
            ' end.
            Dim ePos = findValueEndChar(tagRaw, fPos + 1)
            If ePos > 0 Then
                getTagParam = cleanTagValue(Mid(tagRaw, fPos, ePos - fPos))
            Else
                getTagParam = ""
            End If
        Else
            getTagParam = ""
        End If
    End Function

    ''' <summary>
    ''' When no "&gt;" follows spos the returned htmlTag is empty rather than Nothing, because the
    ''' Return overrides the earlier assignment.
    ''' </summary>
    Private Function getTagData(htmldata, spos) As htmlTag
        getTagData = Nothing
        Dim ht As New htmlTag
        Dim cs = ">"
        Dim tep = InStr(spos, htmldata, cs, CompareMethod.Text)

        If tep > 0 Then
            Dim tpos
            tpos = Mid(htmldata, spos, (tep - spos) + 1)
            ht.tagRaw = tpos

            Dim fit = " name="
            ' Only the first case-insensitive occurrence in the raw tag counts; the same steps
            ' repeat for id, value and class below.
            spos = InStr(tpos, fit, CompareMethod.Text)
            If spos > 0 Then
                spos = spos + fit.length
                tep = findValueEndChar(tpos, spos + 1)
                If tep > 0 Then
                    ht.tagName = cleanTagValue(Mid(tpos, spos, tep - spos))
                End If
            End If

            fit = " id="
            spos = InStr(tpos, fit, CompareMethod.Text)
            If spos > 0 Then
                spos = spos + fit.length
                tep = findValueEndChar(tpos, spos + 1)
                If tep > 0 Then
                    ht.tagID = cleanTagValue(Mid(tpos, spos, tep - spos))
                End If
            End If

            fit = " value="
            spos = InStr(tpos, fit, CompareMethod.Text)
            If spos > 0 Then
                spos = spos + fit.length
                tep = findValueEndChar(tpos, spos + 1)
                If tep > 0 Then
                    ht.tagValue = cleanTagValue(Mid(tpos, spos, tep - spos))
                End If
            End If

            fit = " class="
            spos = InStr(tpos, fit, CompareMethod.Text)
            If spos > 0 Then
                spos = spos + fit.length
                tep = findValueEndChar(tpos, spos + 1)
                If tep > 0 Then
                    ht.tagClass = cleanTagValue(Mid(tpos, spos, tep - spos))
                End If
            End If

        End If

        Return ht
    End Function

    ''' <summary>
    ''' Returns the first tagtag element matching the filters, or an empty htmlTag. With no tagName
    ''' and no tagClass the first tag wins; a tagClass alone is compared case-insensitively with the
    ''' class attribute; a tagName is compared with the name attribute, or with id when the tag has
    ''' no name. tagData ends at the first matching closing tag after the opening tag.
    ''' </summary>
    Public Function findTag(ohtmldata, tagtag, Optional tagName = "", Optional hasClosing = True, Optional tagClass = "", Optional ByRef cspos = Nothing) As htmlTag
        Dim ts = "<" & tagtag
        Dim te = "</" & tagtag & ">"
        If Not hasClosing Then
            te = ">"
        End If
        Dim tagInfo As New htmlTag
        Dim htmldata = ohtmldata
        ' A numeric cspos restricts the search to text from that 1-based position and is advanced
        ' on success, so repeated calls walk through successive matches.
        If cspos IsNot Nothing Then
            htmldata = Mid(ohtmldata, cspos)
        End If
        ' Either "<tag " or "<tag>" is accepted, whichever comes first, so a longer tag name
        ' sharing the prefix is not taken.
        Dim tpos = InStr(htmldata, ts & " ", CompareMethod.Text)
        Dim gpos = InStr(htmldata, ts & ">", CompareMethod.Text)
        If tpos = 0 Or (tpos > 0 And gpos > 0 And gpos < tpos) Then
            tpos = gpos
        End If
        If tpos > 0 Then
            Do While tpos > 0
                tagInfo = getTagData(htmldata, tpos)
                If tagName = "" And tagClass = "" Then
                    If hasClosing Then
                        ' Content starts one past the first ">" after the tag start.
                        tpos = InStr(tpos + 1, htmldata, ">", CompareMethod.Text) + 1
                        If tpos > 0 Then
                            gpos = InStr(tpos, htmldata, te, CompareMethod.Text)
                            If gpos > 0 Then
                                tagInfo.tagData = Mid(htmldata, tpos, gpos - tpos)
                                ' gpos is relative to the substring, so cspos + gpos points just
                                ' past the "<" of the closing tag, and the next call resumes
                                ' there.
                                If cspos IsNot Nothing Then
                                    cspos = cspos + gpos
                                End If
                            Else
                                If cspos IsNot Nothing Then
                                    cspos = cspos + tpos
                                End If
                            End If
                        End If
                    Else
                        ' Without a closing tag, cspos moves just past the matched "<", so the
                        ' same tag is not found again.
                        If cspos IsNot Nothing Then
                            cspos = cspos + tpos
                        End If
                    End If
                    Return tagInfo
                ElseIf tagName = "" Then
                    If LCase(tagInfo.tagClass) = LCase(tagClass) Then
                        If hasClosing Then
                            tpos = InStr(tpos + 1, htmldata, ">", CompareMethod.Text) + 1
                            If tpos > 0 Then
                                gpos = InStr(tpos, htmldata, te, CompareMethod.Text)
                                If gpos > 0 Then
                                    tagInfo.tagData = Mid(htmldata, tpos, gpos - tpos)
                                    If cspos IsNot Nothing Then
                                        cspos = cspos + gpos
                                    End If
                                Else
                                    If cspos IsNot Nothing Then
                                        cspos = cspos + tpos
                                    End If
                                End If
                            End If
                        Else
                            If cspos IsNot Nothing Then
                                cspos = cspos + tpos
                            End If
                        End If
                        Return tagInfo
                    End If
                ElseIf tagInfo.tagName IsNot Nothing Then
                    If LCase(tagInfo.tagName) = LCase(tagName) Then
                        If hasClosing Then
                            tpos = InStr(tpos + 1, htmldata, ">", CompareMethod.Text) + 1
                            If tpos > 0 Then
                                gpos = InStr(tpos, htmldata, te, CompareMethod.Text)
                                If gpos > 0 Then
                                    tagInfo.tagData = Mid(htmldata, tpos, gpos - tpos)
                                    If cspos IsNot Nothing Then
                                        cspos = cspos + gpos
                                    End If
                                Else
                                    If cspos IsNot Nothing Then
                                        cspos = cspos + tpos
                                    End If
                                End If
                            End If
                        Else
                            If cspos IsNot Nothing Then
                                cspos = cspos + tpos
                            End If
                        End If
                        Return tagInfo
                    End If
                ElseIf tagInfo.tagID IsNot Nothing Then
                    If LCase(tagInfo.tagID) = LCase(tagName) Then
                        If hasClosing Then
                            tpos = InStr(tpos + 1, htmldata, ">", CompareMethod.Text) + 1
                            If tpos > 0 Then
                                gpos = InStr(tpos, htmldata, te, CompareMethod.Text)
                                If gpos > 0 Then
                                    tagInfo.tagData = Mid(htmldata, tpos, gpos - tpos)
                                    If cspos IsNot Nothing Then
                                        cspos = cspos + gpos
                                    End If
                                Else
                                    If cspos IsNot Nothing Then
                                        cspos = cspos + tpos
                                    End If
                                End If
                            End If
                        Else
                            If cspos IsNot Nothing Then
                                cspos = cspos + tpos
                            End If
                        End If
                        Return tagInfo
                    End If
                Else
                    ' Tags with neither name nor id cannot match a tagName and are skipped.
                    tagInfo = New htmlTag
                End If
                ' The next candidate is searched from one past the current tag start, using the
                ' same earlier-of-two rule.
                gpos = InStr(tpos + 1, htmldata, ts & ">", CompareMethod.Text)
                tpos = InStr(tpos + 1, htmldata, ts & " ", CompareMethod.Text)
                If tpos = 0 Or (tpos > 0 And gpos > 0 And gpos < tpos) Then
                    tpos = gpos
                End If
            Loop
        End If
        Return New htmlTag
    End Function

    ''' <summary>
    ''' Returns the inner HTML of the form whose name or id matches, or Nothing when no such form or
    ''' closing tag is found.
    ''' </summary>
    Public Function getFormData(ByVal htmldata, formName)
        Dim tagInfo As New htmlTag
        tagInfo = findTag(htmldata, "form", formName)
        Return tagInfo.tagData
    End Function

    ''' <summary>
    ''' Controls are searched without closing tags, so only the opening tag's value attribute is
    ''' read.
    ''' </summary>
    Public Function getControlValue(formData, controlType, controlName)
        Dim tagInfo As New htmlTag
        tagInfo = findTag(formData, controlType, controlName, False)
        Return tagInfo.tagValue
    End Function

    ''' <summary>
    ''' Looks up the form first so a control with the same name elsewhere on the page is not picked,
    ''' returning Nothing when the form yields no data or the control has no value.
    ''' </summary>
    Public Function getFormControlValue(htmldata, formName, controlType, controlName)
        Dim tagInfo As New htmlTag
        Dim formData = getFormData(htmldata, formName)
        If formData <> "" Then
            tagInfo = findTag(formData, controlType, controlName, False)
        End If
        Return tagInfo.tagValue
    End Function

    ''' <summary>
    ''' Only a bare "&lt;title&gt;" opening tag is found, and the trimmed text up to
    ''' "&lt;/title&gt;" is returned, or "" when either part is missing.
    ''' </summary>
    Public Function getTitle(ByVal htmldata)
        Dim title = ""
        Dim ts = "<title>"
        Dim te = "</title>"
        Dim tpos = InStr(htmldata, ts, CompareMethod.Text)
        If tpos > 0 Then
            tpos = tpos + ts.length
            Dim gpos = InStr(tpos, htmldata, te, CompareMethod.Text)
            If gpos > 0 Then
                title = Trim(Mid(htmldata, tpos, gpos - tpos))
            End If
        End If
        Return title
    End Function

End Class

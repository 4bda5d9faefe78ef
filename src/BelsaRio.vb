' Sends one e-mail per verzenden call, built from settings that callers store first through the
' public set methods, Multipurpose1 and Multipurpose2. Address lists grow by appending with ";"
' and attachment paths with "?", while the alias lists run parallel to the address lists by
' position. When the body comes from an HTML file, ParseHTMLSRCBody and its regex callbacks
' rewrite local picture and CSS references to cid links and collect those files, and verzenden
' adds them as linked resources with matching content IDs. lverify must succeed before any send;
' the message then goes out through System.Net.Mail (domain login or pickup directory) or MailKit.
' After a successful send the input files and the picture folder are deleted, and on every path
' that reaches FINISH initmij clears all settings.
Imports System
Imports System.Text
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Net
Imports System.Net.Mail
Imports Microsoft.Win32
Imports System.Net.Mime

''' <summary>
''' ComClass exposes the public members to COM callers; the setters are Functions that always return
''' an empty String and take only strings, integers or booleans.
''' </summary>
<ComClass()>
Public Class BelsaRio

    ''' <summary>
    ''' To addresses joined with ";" by setrecip. verzenden splits this list and aliasrecip on ";"
    ''' and pairs item i with item i, so both lists must keep the same order.
    ''' </summary>
    Dim srecip As String
    Dim ssender As String
    Dim ssubj As String
    Dim sbody As String
    Dim sserver As String
    Dim bhtmlmail As Boolean
    Dim iport As Integer
    Dim bodybestandslocatie As String
    Dim bmezelfinkopieren As Boolean
    ''' <summary>
    ''' Display names for srecip, one per address, with the part before "@" filled in when the
    ''' caller gives no alias.
    ''' </summary>
    Dim aliasrecip As String
    Dim aliassender As String
    ''' <summary>
    ''' CC and BCC lists follow the same ";"-joined pattern as srecip, each with its own parallel
    ''' alias list.
    ''' </summary>
    Dim scc As String
    Dim saliascc As String
    Dim sbcc As String
    Dim saliasbcc As String
    Dim sreplyto As String
    Dim sreplytoalias As String
    ''' <summary>
    ''' "?"-joined file paths. verzenden first attaches what the caller set here, then empties the
    ''' list and refills it with the pictures found in the body file. The position of each picture
    ''' in that second list is its cid index.
    ''' </summary>
    Dim sattachments As String
    ''' <summary>
    ''' Path of a plain-text file sent as text alternate view. When set, its contents also replace
    ''' the message Body, and the file is deleted after a successful send.
    ''' </summary>
    Dim alternateviewbestand As String
    Dim alternateviewbestandrtf As String
    ''' <summary>
    ''' Picture file for the body tag's BACKGROUND attribute, set through setalternateviewbestand
    ''' with a prefix; empty means no background is injected.
    ''' </summary>
    Dim backgroundplaatjebestand As String
    Dim delnotdelay As Boolean
    Dim delnotfailure As Boolean
    Dim delnotsuccess As Boolean
    Dim delnotnever As Boolean
    Dim delnotnone As Boolean
    Dim spriority As String
    ''' <summary>
    ''' Next free cid index, raised by one for each picture embedded by checkreplacefile.
    ''' </summary>
    Dim cidteller As Long
    ''' <summary>
    ''' When True, changeallspecialcharacters turns characters in text between tags into numeric
    ''' entities.
    ''' </summary>
    Dim specialhtmlchers As Boolean
    ''' <summary>
    ''' Encoding used to read the body and alternate files; its WebName also becomes the charset in
    ''' the text and HTML content types.
    ''' </summary>
    Dim inleesbestandconversie As Encoding
    ''' <summary>
    ''' Transfer encoding applied to the alternate views only, not to a Body set through setbody.
    ''' </summary>
    Dim transenc As System.Net.Mime.TransferEncoding
    ''' <summary>
    ''' Set only by lverify. initmij does not touch it, so one successful check stays valid for
    ''' later sends on the same object.
    ''' </summary>
    Dim verifiedlic As Boolean
    Dim firefoxzordercorrectie As Boolean
    ''' <summary>
    ''' Text placed right after the body tag and right before the closing body tag by
    ''' ParseHTMLSRCZorder.
    ''' </summary>
    Dim stringvoorbody As String
    Dim stringnabody As String
    ''' <summary>
    ''' Folder whose pictures are always embedded and which is deleted after a successful send; kept
    ''' with a trailing backslash.
    ''' </summary>
    Dim plaatjesfolder As String
    Dim ontvangstbevestiging As Boolean
    ''' <summary>
    ''' When not empty, the message is written to this folder by System.Net.Mail instead of being
    ''' sent over the network.
    ''' </summary>
    Dim Pickupdir As String
    ''' <summary>
    ''' Debug mode keeps copies of the input files, the picture folder and each body stage in a
    ''' folder under maindir.
    ''' </summary>
    Dim bDEBUG As Boolean
    ''' <summary>
    ''' Directory of the body file with a trailing backslash, set only in debug mode. Its length is
    ''' cut off the body path when building the debug folder name.
    ''' </summary>
    Dim maindir As String
    ''' <summary>
    ''' Free option text from Multipurpose1. The value "GEENZINDEXCORRECTIEW2010" changes how
    ''' z-index values are adjusted.
    ''' </summary>
    Dim extrainstructies1 As String

    ''' <summary>
    ''' Login parts set through Multipurpose2. A password and user name together give an explicit
    ''' login, and a domain also forces System.Net.Mail.
    ''' </summary>
    Private WW_EMAIL As String
    Private USER_EMAIL As String
    Private DOMEIN_EMAIL As String
    ''' <summary>
    ''' initmij leaves verifiedlic and bDEBUG alone, so they are set here once for the object's
    ''' lifetime.
    ''' </summary>
    Public Sub New()
        initmij()
        verifiedlic = False
        bDEBUG = False
    End Sub
    ''' <summary>
    ''' Defaults for a new message: quoted-printable, the system default encoding, port 25, HTML
    ''' mail, High priority and the z-order correction on. verzenden calls this at its end, so every
    ''' address, attachment and body must be set again before the next send.
    ''' </summary>
    Private Sub initmij()
        transenc = System.Net.Mime.TransferEncoding.QuotedPrintable
        inleesbestandconversie = Encoding.Default
        specialhtmlchers = False
        cidteller = 0
        delnotdelay = True
        delnotfailure = True
        delnotsuccess = True
        delnotnever = False
        delnotnone = False
        spriority = "High"
        sreplytoalias = ""
        sreplyto = ""
        sattachments = ""
        scc = ""
        saliascc = ""
        sbcc = ""
        saliasbcc = ""
        alternateviewbestand = ""
        alternateviewbestandrtf = ""
        backgroundplaatjebestand = ""
        srecip = ""
        ssender = ""
        ssubj = ""
        sbody = ""
        sserver = ""
        bhtmlmail = True
        iport = 25
        bodybestandslocatie = ""
        bmezelfinkopieren = False
        aliasrecip = ""
        aliassender = ""
        firefoxzordercorrectie = True
        stringvoorbody = ""
        stringnabody = ""
        plaatjesfolder = ""
        ontvangstbevestiging = False
        Pickupdir = ""
        extrainstructies1 = ""
        WW_EMAIL = ""
        USER_EMAIL = ""
        DOMEIN_EMAIL = ""
    End Sub
    ''' <summary>
    ''' Stored as given. verzenden compares case-sensitively with "High" and "Low"; any other text,
    ''' such as "high", gives Normal priority.
    ''' </summary>
    Public Function setpriority(ByVal s As String) As String
        Dim sreturn As String
        sreturn = ""
        spriority = s
        Return sreturn
    End Function
    ''' <summary>
    ''' Stores the five flags, which verzenden lists in its error text.
    ''' </summary>
    Public Function setdeliverynotes(ByVal bdelay As Boolean, ByVal bfailure As Boolean, ByVal bsuccess As Boolean, ByVal bnever As Boolean, ByVal bnone As Boolean) As String
        Dim sreturn As String
        sreturn = ""
        delnotdelay = bdelay
        delnotfailure = bfailure
        delnotsuccess = bsuccess
        delnotnever = bnever
        delnotnone = bnone
        Return sreturn
    End Function
    ''' <summary>
    ''' Returns the trimmed text before the first "@", or the whole trimmed string when there is
    ''' none. For example, " info@host " gives "info". This is used as the display name when no
    ''' alias is given.
    ''' </summary>
    Private Function linksvanapenstaart(ByVal s As String) As String
        If IsDBNull(InStr(1, s, "@")) Then
            Return Trim(s)
        End If
        If InStr(1, s, "@") > 0 Then
            Return Trim(Left(s, InStr(1, s, "@") - 1))
        Else
            Return Trim(s)
        End If
    End Function

    ''' <summary>
    ''' Replaces every c1 in c3 by c2, scanning left to right. Arguments pass through cnul, so
    ''' Nothing or DBNull becomes "". An empty c1 returns c3 unchanged.
    ''' </summary>
    Private Function vervangenkarakter(c1, c2, c3) As String
        Dim lpos As Long
        Dim lloc As Long
        Dim sreturn As String
        sreturn = ""
        c1 = cnul(c1)
        c2 = cnul(c2)
        c3 = cnul(c3)
        lpos = 1
        lloc = cnullong(InStr(CInt(lpos), c3, c1))
        If Len(c1) <> 0 Then
            Do While lloc <> 0
                ' Trace with c1 ";", c2 "" and c3 "a;b;c": the first hit at 2 gives "ab;c"; the
                ' search resumes at 2 and finds 3, giving "abc". Search then returns 0 and the
                ' loop ends.
                lpos = InStr(CInt(lpos), c3, c1)
                c3 = Left(c3, lpos - 1) & c2 & Right(c3, Len(c3) - lpos - Len(c1) + 1)
                ' Resuming after the inserted c2 keeps a replacement that itself contains c1 from
                ' being matched again.
                lpos = lpos + Len(c2)
                lloc = cnullong(InStr(CInt(lpos), c3, c1))
            Loop
        End If
        sreturn = c3
        Return sreturn
    End Function

    ''' <summary>
    ''' Appends one To address. Two calls, ("a@x", "") and ("b@y", "Bee"), give "a@x;b@y" and
    ''' "a;Bee". Unlike setsender, ";" is not removed here, so an argument holding several addresses
    ''' becomes several list entries, and its alias is used only by the first of them.
    ''' </summary>
    Public Function setrecip(ByVal sx As String, ByVal saliasx As String) As String
        Dim sreturn As String
        Dim s As String
        Dim salias As String
        s = sx
        salias = saliasx
        sreturn = ""
        If Len(srecip) = 0 Then
            srecip = s
            If Len(salias) > 0 Then
                aliasrecip = salias
            Else
                aliasrecip = linksvanapenstaart(s)
            End If
        Else
            srecip = srecip & ";" & s
            If Len(salias) > 0 Then
                aliasrecip = aliasrecip & ";" & salias
            Else
                aliasrecip = aliasrecip & ";" & linksvanapenstaart(s)
            End If
        End If
        Return sreturn
    End Function

    ''' <summary>
    ''' A non-empty folder makes verzenden use System.Net.Mail with SSL off and pickup-directory
    ''' delivery.
    ''' </summary>
    Public Function setpickupdir(ByVal s As String) As String
        Dim sreturn As String
        sreturn = ""
        Pickupdir = s
        Return sreturn
    End Function

    ''' <summary>
    ''' Call this before verzenden: issubdir compares this value with file directories that end in a
    ''' backslash, so the slash added here is what makes the comparison match.
    ''' </summary>
    Public Function setplaatjesfolder(ByVal s As String) As String
        Dim sreturn As String
        sreturn = ""
        plaatjesfolder = s
        ' An empty argument stays empty, so no folder is deleted after the send.
        If plaatjesfolder <> "" And Right(plaatjesfolder, 1) <> "\" Then plaatjesfolder = plaatjesfolder & "\"
        Return sreturn
    End Function
    Public Function setstringnabody(ByVal s As String) As String
        Dim sreturn As String
        sreturn = ""
        stringnabody = s
        Return sreturn
    End Function
    Public Function setstringvoorbody(ByVal s As String) As String
        Dim sreturn As String
        sreturn = ""
        stringvoorbody = s
        Return sreturn
    End Function

    ''' <summary>
    ''' One entry point with three targets chosen by a 10-character prefix. "BACKGROUN?C:\p\bg.jpg"
    ''' sets the background picture "C:\p\bg.jpg", "RTFRTFRTF?" sets the rich-text view file, and
    ''' any other text sets the plain-text view file. Each call replaces the earlier value of its
    ''' kind.
    ''' </summary>
    Public Function setalternateviewbestand(ByVal s As String) As String
        Dim sreturn As String
        sreturn = ""
        If Left(s, 10) = "BACKGROUN?" Then
            backgroundplaatjebestand = Right(s, Len(s) - 10)
        Else
            If Left(s, 10) = "RTFRTFRTF?" Then
                alternateviewbestandrtf = Right(s, Len(s) - 10)
            Else
                alternateviewbestand = s
            End If
        End If
        Return sreturn
    End Function

    ''' <summary>
    ''' Every ";" is stripped from address and alias, so the sender stays a single address; an empty
    ''' alias falls back to the part before "@".
    ''' </summary>
    Public Function setsender(ByVal sx As String, ByVal saliasx As String) As String
        Dim sreturn As String
        Dim s As String
        Dim salias As String
        s = vervangenkarakter(";", "", sx)
        salias = vervangenkarakter(";", "", saliasx)
        sreturn = ""
        ssender = s
        If Len(salias) > 0 Then
            aliassender = salias
        Else
            aliassender = linksvanapenstaart(s)
        End If
        Return sreturn
    End Function
    ''' <summary>
    ''' "?" cannot occur in a Windows path, so verzenden's split on "?" recovers each path. These
    ''' files are attached in both body modes because verzenden attaches them before it empties the
    ''' list.
    ''' </summary>
    Public Function setattachment(ByVal s As String) As String
        Dim sreturn As String
        sreturn = ""
        If Len(sattachments) = 0 Then
            sattachments = s
        Else
            sattachments = sattachments & "?" & s
        End If
        Return sreturn
    End Function
    ''' <summary>
    ''' Same cleaning as setsender. When no reply-to is set at send time, the sender address is
    ''' used.
    ''' </summary>
    Public Function setreplyto(ByVal sx As String, ByVal saliasx As String) As String
        Dim sreturn As String
        Dim s As String
        Dim salias As String
        s = vervangenkarakter(";", "", sx)
        salias = vervangenkarakter(";", "", saliasx)
        sreturn = ""
        sreplyto = s
        If Len(salias) > 0 Then
            sreplytoalias = salias
        Else
            sreplytoalias = linksvanapenstaart(s)
        End If
        Return sreturn
    End Function

    ''' <summary>
    ''' Stores the option text in extrainstructies1 as given; the return is always empty.
    ''' </summary>
    Public Function Multipurpose1(ByVal s As String) As String
        ' V2.3.5 Multipurpose method 1, accepteerd 1 string
        Dim sreturn As String
        sreturn = ""
        extrainstructies1 = s
        Return sreturn
    End Function

    ''' <summary>
    ''' Takes "KEY:value" with the key matched case-insensitively and the value kept as typed. For
    ''' example, "user_email:abc" sets USER_EMAIL to "abc". Text with no known prefix is ignored.
    ''' </summary>
    Public Function Multipurpose2(ByVal s As String) As String
        ' V2.3.5 Multipurpose method 2, accepteerd 1 string
        Dim sreturn As String
        sreturn = ""
        If UCase(Left(s, 9)) = "WW_EMAIL:" Then
            WW_EMAIL = Right(s, Len(s) - 9)
        Else
            If UCase(Left(s, 11)) = "USER_EMAIL:" Then
                USER_EMAIL = Right(s, Len(s) - 11)
            Else
                If UCase(Left(s, 13)) = "DOMEIN_EMAIL:" Then
                    DOMEIN_EMAIL = Right(s, Len(s) - 13)
                End If
            End If
        End If
        Return sreturn
    End Function

    Public Function Multipurpose3(ByVal s As String) As String
        ' V2.3.5 Multipurpose method 3, accepteerd 1 string
        Dim sreturn As String
        sreturn = ""
        Return sreturn
    End Function
    Public Function Multipurpose4(ByVal s As String) As String
        ' V2.3.5 Multipurpose method 4, accepteerd 1 string
        Dim sreturn As String
        sreturn = ""
        Return sreturn
    End Function
    Public Function Multipurpose5(ByVal s As String) As String
        ' V2.3.5 Multipurpose method 5, accepteerd 1 string
        Dim sreturn As String
        sreturn = ""
        Return sreturn
    End Function

    Public Function setserver(ByVal s As String) As String
        Dim sreturn As String
        sreturn = ""
        sserver = s
        Return sreturn
    End Function
    ''' <summary>
    ''' Port 465 gives SSL from connect in MailKit; 465 and 587 turn EnableSsl on for
    ''' System.Net.Mail.
    ''' </summary>
    Public Function setport(ByVal i As Integer) As String
        Dim sreturn As String
        sreturn = ""
        iport = i
        Return sreturn
    End Function
    ''' <summary>
    ''' When True, verzenden adds a Disposition-Notification-To header with the sender address.
    ''' </summary>
    Public Function setontvangstbevestiging(ByVal b As Boolean) As String
        Dim sreturn As String
        sreturn = ""
        ontvangstbevestiging = b
        Return sreturn
    End Function
    ''' <summary>
    ''' Chooses ParseHTMLSRCZorder, which wraps body text in spans and raises z-index values by 100,
    ''' over ParseHTMLSRCZorder2 for body files.
    ''' </summary>
    Public Function setfirefoxzordercorrectie(ByVal b As Boolean) As String
        Dim sreturn As String
        sreturn = ""
        firefoxzordercorrectie = b
        Return sreturn
    End Function
    ''' <summary>
    ''' Applies only to a body given through setbody; a body file is always sent as HTML.
    ''' </summary>
    Public Function sethtmlmail(ByVal b As Boolean) As String
        Dim sreturn As String
        sreturn = ""
        bhtmlmail = b
        Return sreturn
    End Function
    Public Function setbmezelfinkopieren(ByVal b As Boolean) As String
        Dim sreturn As String
        sreturn = ""
        bmezelfinkopieren = b
        Return sreturn
    End Function
    ''' <summary>
    ''' The text body and the body file exclude each other: whichever of setbody or
    ''' setbodybestandslocatie is called last wins.
    ''' </summary>
    Public Function setbody(ByVal s As String) As String
        Dim sreturn As String
        sreturn = ""
        sbody = s
        bodybestandslocatie = ""
        Return sreturn
    End Function

    ''' <summary>
    ''' A body file path. verzenden reads it, parses it and deletes it after a successful send.
    ''' </summary>
    Public Function setbodybestandslocatie(ByVal s As String) As String
        Dim sreturn As String
        Dim x As FileInfo
        sreturn = ""
        bodybestandslocatie = s
        ' Only in debug mode does maindir get the file's directory; otherwise it keeps its old
        ' value, which is Nothing at first.
        If bDEBUG Then
            x = New FileInfo(bodybestandslocatie)
            If x.Exists Then
                maindir = x.DirectoryName
                If Right(maindir, 1) <> "\" Then
                    maindir = maindir & "\"
                End If
            End If
            x = Nothing
        End If
        sbody = ""
        Return sreturn
    End Function


    Public Function setsubj(ByVal s As String) As String
        Dim sreturn As String
        sreturn = ""
        ssubj = s
        Return sreturn
    End Function
    ''' <summary>
    ''' True when xsubdir lies under xdir, equals plaatjesfolder, or equals xdir, compared
    ''' case-insensitively. With xdir "C:\mail\", a picture directory of "c:\MAIL\img\" passes,
    ''' while "D:\pics\" passes only if plaatjesfolder is "D:\PICS\".
    ''' </summary>
    Private Function issubdir(ByVal xdir As String, ByVal xsubdir As String) As Boolean
        'V1.6.0 aangepast, als plaatje in de body in de plaatjes map zit dan altijd toevoegen
        Return Left(UCase(xsubdir), Len(xdir)) = UCase(xdir) Or UCase(plaatjesfolder) = UCase(xsubdir) Or xsubdir = xdir
    End Function
    ''' <summary>
    ''' Resolves x with FileInfo, so a relative path is taken against the process working directory.
    ''' It returns True, with the full path in sbestandvolledig, only when the file exists and its
    ''' directory passes issubdir against sdir.
    ''' </summary>
    Private Function iseenbestandinsubdir(ByVal x As String, ByRef sbestandvolledig As String, ByRef erindicatie As Boolean, ByVal sdir As String) As Boolean
        Dim s As String
        Dim sdirectory As String
        ' An invalid path, such as one with characters FileInfo rejects, jumps here. The result is
        ' False with erindicatie True instead of an exception reaching the regex callback.
        On Error GoTo L0
        erindicatie = False
        iseenbestandinsubdir = False
        sbestandvolledig = ""
        sdirectory = ""
        s = x

        Dim inf As New FileInfo(s)

        If inf.Exists Then
            sdirectory = inf.DirectoryName
            If Right(sdirectory, 1) <> "\" Then
                sdirectory = sdirectory & "\"
            End If
        End If

        If inf.Exists Then
            If issubdir(sdir, sdirectory) Then
                iseenbestandinsubdir = True
                sbestandvolledig = inf.FullName
            Else
                iseenbestandinsubdir = False
                sbestandvolledig = ""
            End If
        Else
            iseenbestandinsubdir = False
            sbestandvolledig = ""
        End If
        inf = Nothing
        Exit Function
L0:
        erindicatie = True
        Err.Clear()
        iseenbestandinsubdir = False
        sbestandvolledig = ""
        Exit Function
    End Function

    ''' <summary>
    ''' Receives one quoted path, quotes included, from replpassstr or replpassstr2 and returns a
    ''' quoted cid reference when the file can be embedded, or the original match otherwise. Single
    ''' quotes become double quotes only when a file is found.
    ''' </summary>
    Private Function checkreplacefile(ByVal m As Match) As String
        Dim wasgevonden As Boolean
        Dim sdirectory As String
        Dim xdir As FileInfo
        wasgevonden = False
        xdir = New FileInfo(bodybestandslocatie)
        sdirectory = xdir.DirectoryName
        Dim erindicatie As Boolean
        Dim sbestandvolledig As String
        erindicatie = False
        sbestandvolledig = ""

        Dim swvas As String
        Dim s As String
        swvas = m.ToString()
        s = m.ToString()
        ' These two steps drop the first and last character, which are the quotes; "/" becomes "\"
        ' so web-style relative paths work as Windows paths.
        s = Left(s, Len(s) - 1)
        s = Right(s, Len(s) - 1)
        s = s.Replace("/", "\")
        If Right(sdirectory, 1) <> "\" Then sdirectory = sdirectory & "\"
        ' A leading "\" is dropped so the path can be appended to the body directory, which
        ' already ends in "\".
        If Left(s, 1) = "\" Then s = Right(s, Len(s) - 1)
        Dim sdirectory2 As String
        sdirectory2 = sdirectory
        ' This differs from sdirectory only when the directory starts with "\", as in a UNC path
        ' "\\srv\share\", where it gives "\srv\share\".
        If Left(sdirectory2, 1) = "\" Then sdirectory2 = Right(sdirectory2, Len(sdirectory2) - 1)

        ' Three attempts in order: the path as written, the path under the body file's directory,
        ' and the same under the shortened directory. For a body at "C:\mail\b.htm" and src
        ' "img/logo.png", the second attempt finds "C:\mail\img\logo.png".
        If iseenbestandinsubdir(s, sbestandvolledig, erindicatie, sdirectory) Then
            If Len(sattachments) = 0 Then
                sattachments = sbestandvolledig
            Else
                sattachments = sattachments & "?" & sbestandvolledig
            End If
            ' Each hit appends the file to sattachments and writes a cid with the same index. If
            ' the first picture found is "logo.png", it becomes "cid:att-pic.0.png@IXTETIA" and
            ' is item 0 in the list. A file referenced twice is attached twice, under two indexes.
            s = """cid:att-pic." & cidteller & extensieuit(sbestandvolledig) & "@IXTETIA"""
            cidteller = cidteller + 1
            wasgevonden = True
        Else
            If iseenbestandinsubdir(sdirectory & s, sbestandvolledig, erindicatie, sdirectory) Then
                If Len(sattachments) = 0 Then
                    sattachments = sbestandvolledig
                Else
                    sattachments = sattachments & "?" & sbestandvolledig
                End If
                s = """cid:att-pic." & cidteller & extensieuit(sbestandvolledig) & "@IXTETIA"""
                cidteller = cidteller + 1
                wasgevonden = True
            Else
                If iseenbestandinsubdir(sdirectory2 & s, sbestandvolledig, erindicatie, sdirectory2) Then
                    If Len(sattachments) = 0 Then
                        sattachments = sbestandvolledig
                    Else
                        sattachments = sattachments & "?" & sbestandvolledig
                    End If
                    s = """cid:att-pic." & cidteller & extensieuit(sbestandvolledig) & "@IXTETIA"""
                    cidteller = cidteller + 1
                    wasgevonden = True
                End If
            End If
        End If

        ' When no attempt succeeds, the reference is left exactly as written, so missing files and
        ' files outside the allowed folders stay as normal links.
        If wasgevonden = False Then
            s = swvas
        End If
        Return s
    End Function
    ''' <summary>
    ''' Replaces each quoted path ending in .jpeg, .jpg, .gif, .bmp, .png or .css inside one
    ''' attribute match. The extension letters are matched in either case through character classes,
    ''' and a quoted part may not contain its own quote, tab or line break.
    ''' </summary>
    Private Function replpassstr(ByVal m As Match) As String
        Dim re As Regex
        Dim s As String
        re = New Regex("""[^""\t\r\n]*(\.[Jj][Pp][Ee][Gg]|\.[Jj][Pp][Gg]|\.[Gg][Ii][Ff]|\.[Bb][Mm][Pp]|\.[Pp][Nn][Gg]|\.[Cc][Ss][Ss])""|'[^'\t\r\n]*(\.[Jj][Pp][Ee][Gg]|\.[Jj][Pp][Gg]|\.[Gg][Ii][Ff]|\.[Bb][Mm][Pp]|\.[Pp][Nn][Gg]|\.[Cc][Ss][Ss])'")
        s = m.ToString()
        s = re.Replace(s, AddressOf checkreplacefile)
        re = Nothing
        Return s
    End Function

    ''' <summary>
    ''' Works on one whole tag that contains src=. Only the src attribute is passed on, so other
    ''' quoted values in the tag, such as alt="a.png", are not touched.
    ''' </summary>
    Private Function replpass1(ByVal m As Match) As String
        Dim re As Regex
        Dim s As String
        re = New Regex("[Ss][Rr][Cc][ \t\r\n]*=[ \t\r\n]*(""[^""\t\r\n]*(\.[Jj][Pp][Ee][Gg]|\.[Jj][Pp][Gg]|\.[Gg][Ii][Ff]|\.[Bb][Mm][Pp]|\.[Pp][Nn][Gg]|\.[Cc][Ss][Ss])""|'[^'\t\r\n]*(\.[Jj][Pp][Ee][Gg]|\.[Jj][Pp][Gg]|\.[Gg][Ii][Ff]|\.[Bb][Mm][Pp]|\.[Pp][Nn][Gg]|\.[Cc][Ss][Ss])')")
        s = m.ToString()
        s = re.Replace(s, AddressOf replpassstr)
        re = Nothing
        Return s
    End Function

    ''' <summary>
    ''' Same as replpass1 for a background= attribute.
    ''' </summary>
    Private Function replpass2(ByVal m As Match) As String
        Dim re As Regex
        Dim s As String
        re = New Regex("[Bb][Aa][Cc][Kk][Gg][Rr][Oo][Uu][Nn][Dd][ \t\r\n]*=[ \t\r\n]*(""[^""\t\r\n]*(\.[Jj][Pp][Ee][Gg]|\.[Jj][Pp][Gg]|\.[Gg][Ii][Ff]|\.[Bb][Mm][Pp]|\.[Pp][Nn][Gg]|\.[Cc][Ss][Ss])""|'[^'\t\r\n]*(\.[Jj][Pp][Ee][Gg]|\.[Jj][Pp][Gg]|\.[Gg][Ii][Ff]|\.[Bb][Mm][Pp]|\.[Pp][Nn][Gg]|\.[Cc][Ss][Ss])')")
        s = m.ToString()
        s = re.Replace(s, AddressOf replpassstr)
        re = Nothing
        Return s
    End Function

    ''' <summary>
    ''' Receives the opening body tag and writes a BACKGROUND attribute before the closing "&gt;".
    ''' "&lt;body bgcolor=white&gt;" becomes "&lt;body bgcolor=white
    ''' BACKGROUND="cid:att-pic.BACKGROUND.jpg@IXTETIA"  &gt;" for a .jpg background. A self-closing
    ''' "/" is moved back to just before "&gt;".
    ''' </summary>
    Private Function replpass4(ByVal m As Match) As String
        Dim s As String
        Dim blast As Boolean
        blast = False
        s = m.ToString()
        s = Left(s, Len(s) - 1)
        If Right(s, 1) = "/" Then
            blast = True
            s = Left(s, Len(s) - 1)
        End If
        ' This cid must match the content ID of the background LinkedResource in verzenden; for
        ' "C:\x\bg.jpg" both use "att-pic.BACKGROUND.jpg@IXTETIA".
        s = s & " BACKGROUND=""cid:att-pic.BACKGROUND" & extensieuit(backgroundplaatjebestand) & "@IXTETIA""  "
        If blast Then s = s & "/"
        s = s & ">"
        Return s
    End Function
    ''' <summary>
    ''' Same as replpass1 for an href= attribute, which is how linked .css files get embedded.
    ''' </summary>
    Private Function replpass3(ByVal m As Match) As String
        Dim re As Regex
        Dim s As String
        re = New Regex("[Hh][Rr][Ee][Ff][ \t\r\n]*=[ \t\r\n]*(""[^""\t\r\n]*(\.[Jj][Pp][Ee][Gg]|\.[Jj][Pp][Gg]|\.[Gg][Ii][Ff]|\.[Bb][Mm][Pp]|\.[Pp][Nn][Gg]|\.[Cc][Ss][Ss])""|'[^'\t\r\n]*(\.[Jj][Pp][Ee][Gg]|\.[Jj][Pp][Gg]|\.[Gg][Ii][Ff]|\.[Bb][Mm][Pp]|\.[Pp][Nn][Gg]|\.[Cc][Ss][Ss])')")
        s = m.ToString()
        s = re.Replace(s, AddressOf replpassstr)
        re = Nothing
        Return s
    End Function
    Private Function ParseHTMLSRCBody(ByRef sbody As String) As String
        Dim sreturn As String
        Dim rx As Regex
        Dim rx2 As Regex
        Dim rx3 As Regex
        Dim rx4 As Regex
        ' The counter restarts at 0 for every parse because it must equal the position of each
        ' picture in sattachments. verzenden empties that list just before parsing, and its
        ' linked-resource loop gives item n the content ID "att-pic.n<ext>@IXTETIA". Parsing
        ' without first emptying sattachments breaks that pairing.
        cidteller = 0
        ' The whitespace required before src, background or href keeps names such as data-src from
        ' matching.
        rx = New Regex("<[^<>]*[ \t\r\n][Ss][Rr][Cc][ \t\r\n]*=[ \t\r\n]*(""[^""\t\r\n]*(\.[Jj][Pp][Ee][Gg]|\.[Jj][Pp][Gg]|\.[Gg][Ii][Ff]|\.[Bb][Mm][Pp]|\.[Pp][Nn][Gg]|\.[Cc][Ss][Ss])""|'[^'\t\r\n]*(\.[Jj][Pp][Ee][Gg]|\.[Jj][Pp][Gg]|\.[Gg][Ii][Ff]|\.[Bb][Mm][Pp]|\.[Pp][Nn][Gg]|\.[Cc][Ss][Ss])')[^<>]*>")
        rx2 = New Regex("<[^<>]*[ \t\r\n][Bb][Aa][Cc][Kk][Gg][Rr][Oo][Uu][Nn][Dd][ \t\r\n]*=[ \t\r\n]*(""[^""\t\r\n]*(\.[Jj][Pp][Ee][Gg]|\.[Jj][Pp][Gg]|\.[Gg][Ii][Ff]|\.[Bb][Mm][Pp]|\.[Pp][Nn][Gg]|\.[Cc][Ss][Ss])""|'[^'\t\r\n]*(\.[Jj][Pp][Ee][Gg]|\.[Jj][Pp][Gg]|\.[Gg][Ii][Ff]|\.[Bb][Mm][Pp]|\.[Pp][Nn][Gg]|\.[Cc][Ss][Ss])')[^<>]*>")
        rx3 = New Regex("<[^<>]*[ \t\r\n][Hh][Rr][Ee][Ff][ \t\r\n]*=[ \t\r\n]*(""[^""\t\r\n]*(\.[Jj][Pp][Ee][Gg]|\.[Jj][Pp][Gg]|\.[Gg][Ii][Ff]|\.[Bb][Mm][Pp]|\.[Pp][Nn][Gg]|\.[Cc][Ss][Ss])""|'[^'\t\r\n]*(\.[Jj][Pp][Ee][Gg]|\.[Jj][Pp][Gg]|\.[Gg][Ii][Ff]|\.[Bb][Mm][Pp]|\.[Pp][Nn][Gg]|\.[Cc][Ss][Ss])')[^<>]*>")
        ' Unquoted src=path with no spaces around "=" and with whitespace after the value. "<img
        ' src=a.png alt=x>" matches, while "<img src=a.png>" does not.
        rx4 = New Regex("<[^<>]*[ \t\r\n][Ss][Rr][Cc]=([^ ""'\t\r\n]*(\.[Jj][Pp][Ee][Gg]|\.[Jj][Pp][Gg]|\.[Gg][Ii][Ff]|\.[Bb][Mm][Pp]|\.[Pp][Nn][Gg]|\.[Cc][Ss][Ss])[ \t\r\n])[^<>]*>")
        Dim s As String
        s = sbody
        ' Order of passes: quoted src, background, href, unquoted src. Each embedded file gets the
        ' next cidteller value in the order it is met.
        s = rx.Replace(s, AddressOf replpass1)
        s = rx2.Replace(s, AddressOf replpass2)
        s = rx3.Replace(s, AddressOf replpass3)
        s = rx4.Replace(s, AddressOf replpass2010)
        ' The background picture is handled apart from sattachments; its fixed "BACKGROUND" name
        ' in the cid keeps it apart from the numbered pictures.
        If backgroundplaatjebestand <> "" Then
            Dim rx5 As Regex
            rx5 = New Regex("<[ \t\r\n]*[Bb][Oo][Dd][Yy][^<>]*>")
            s = rx5.Replace(s, AddressOf replpass4)
            rx5 = Nothing
        End If
        sbody = s

        rx2 = Nothing
        rx = Nothing
        rx3 = Nothing
        rx4 = Nothing
        sreturn = ""
        Return sreturn
    End Function

    ''' <summary>
    ''' Narrows a tag matched by the unquoted-src pattern down to the " src=value " part and passes
    ''' that part to replpassstr2.
    ''' </summary>
    Private Function replpass2010(ByVal m As Match) As String
        Dim re As Regex
        Dim s As String
        re = New Regex("[ \t\r\n][Ss][Rr][Cc]=([^ ""'\t\r\n]*(\.[Jj][Pp][Ee][Gg]|\.[Jj][Pp][Gg]|\.[Gg][Ii][Ff]|\.[Bb][Mm][Pp]|\.[Pp][Nn][Gg]|\.[Cc][Ss][Ss])[ \t\r\n])")
        s = m.ToString()
        s = re.Replace(s, AddressOf replpassstr2)
        re = Nothing
        Return s
    End Function

    ''' <summary>
    ''' Trace for " src=logo.png ": CR, LF, vertical tab and form feed are removed and spaces
    ''' trimmed, giving "src=logo.png". Cutting 4 characters gives "logo.png", which is wrapped in
    ''' double quotes for checkreplacefile.
    ''' </summary>
    Private Function replpassstr2(ByVal m As Match) As String
        Dim s As String
        Dim re As Regex
        s = m.ToString()
        s = Trim(vervangenkarakter(Chr(12), "", Trim(vervangenkarakter(Chr(11), "", Trim(vervangenkarakter(Chr(10), "", Trim(vervangenkarakter(Chr(13), "", Trim(s)))))))))
        s = Trim(Right(s, Len(s) - 4))
        s = Chr(34) & s & Chr(34)
        re = New Regex("""[^ ""'\t\r\n]*(\.[Jj][Pp][Ee][Gg]|\.[Jj][Pp][Gg]|\.[Gg][Ii][Ff]|\.[Bb][Mm][Pp]|\.[Pp][Nn][Gg]|\.[Cc][Ss][Ss])""")
        s = re.Replace(s, AddressOf checkreplacefile)
        re = Nothing
        ' The attribute is rebuilt with spaces on both sides and is always quoted, even when the
        ' file was not found.
        Return " SRC=" & s & " "
    End Function

    Private Function bestaatbestandslocatie(ByVal s As String) As Boolean
        bestaatbestandslocatie = DetermineIfFileExists(s)
    End Function
    ''' <summary>
    ''' Splits arg on the separator and returns the piece count. An empty arg gives one empty piece,
    ''' so the count is at least 1.
    ''' </summary>
    Private Sub splitargs(ByRef strArgs() As String, ByRef lcount As Long, ByVal scheidingsteken As String, ByVal arg As String)
        strArgs = arg.Split(scheidingsteken)
        lcount = UBound(strArgs) + 1
    End Sub
    ''' <summary>
    ''' Same append rules as setrecip, for CC.
    ''' </summary>
    Public Function setcc(ByVal sx As String, ByVal saliasx As String) As String
        Dim sreturn As String
        Dim s As String
        Dim salias As String
        s = sx
        salias = saliasx
        sreturn = ""
        If Len(scc) = 0 Then
            scc = s
            If Len(salias) > 0 Then
                saliascc = salias
            Else
                saliascc = linksvanapenstaart(s)
            End If
        Else
            scc = scc & ";" & s
            If Len(salias) > 0 Then
                saliascc = saliascc & ";" & salias
            Else
                saliascc = saliascc & ";" & linksvanapenstaart(s)
            End If
        End If
        Return sreturn
    End Function

    ''' <summary>
    ''' Same append rules as setrecip, for BCC. verzenden also builds a header text from this list
    ''' for pickup delivery.
    ''' </summary>
    Public Function setbcc(ByVal sx As String, ByVal saliasx As String) As String
        Dim sreturn As String
        Dim s As String
        Dim salias As String
        s = sx
        salias = saliasx
        sreturn = ""
        If Len(sbcc) = 0 Then
            sbcc = s
            If Len(salias) > 0 Then
                saliasbcc = salias
            Else
                saliasbcc = linksvanapenstaart(s)
            End If
        Else
            sbcc = sbcc & ";" & s
            If Len(salias) > 0 Then
                saliasbcc = saliasbcc & ";" & salias
            Else
                saliasbcc = saliasbcc & ";" & linksvanapenstaart(s)
            End If
        End If
        Return sreturn
    End Function

    ''' <summary>
    ''' Returns s(l) when l is below arglengte and "" otherwise, so an alias list shorter than its
    ''' address list gives the extra addresses an empty display name.
    ''' </summary>
    Public Function alsbestaatindex(ByVal s() As String, ByVal l As Long, ByVal arglengte As Long) As String
        If l + 1 > arglengte Then
            alsbestaatindex = ""
        Else
            alsbestaatindex = s(l)
        End If
    End Function

    Public Function verzenden() As String
        Dim smtp As System.Net.Mail.SmtpClient = Nothing
        Dim mailkitsmtp As MailKit.Net.Smtp.SmtpClient = Nothing
        Dim attachmentresource As System.Net.Mail.LinkedResource = Nothing
        Dim attachment As System.Net.Mail.Attachment = Nothing
        Dim alt_bestand_val As AlternateView = Nothing
        Dim alt_bestand_val_html As AlternateView = Nothing
        Dim alt_bestand_val_rtf As AlternateView = Nothing
        Dim x() As String = Nothing
        Dim l3 As Long
        Dim lcountaliasrecip As Long
        Dim saliassen() As String = Nothing
        Dim lcountreciptje As Long
        Dim laantal As Long
        Dim sreturn As String
        Dim usemailkit As Boolean

        ' MailKit is used unless a domain login or a pickup directory is set, because those two
        ' paths rely on NetworkCredential with a domain and on SmtpClient pickup delivery.
        If DOMEIN_EMAIL <> "" Or Pickupdir <> "" Then
            usemailkit = False
        Else
            usemailkit = True
        End If

        ' Snapshots of the body after each stage: raw file, after cid rewriting, after z-order
        ' handling, after entity conversion, and the final Body. Debug mode writes them as
        ' body1.txt to body5.txt.
        Dim sbodyZonderPlaatjes As String
        Dim sbodynaSrc2intabody As String
        Dim sbody3 As String
        Dim sbody4 As String
        Dim sbody5 As String
        Dim nbeurt As Boolean
        nbeurt = True
        sbodyZonderPlaatjes = ""
        sbodynaSrc2intabody = ""
        sbody3 = ""
        sbody4 = ""
        sbody5 = ""
        Dim suniek As String
        suniek = ""

        Dim i As Long
        Dim lteller As Long
        Dim serror As String
        Dim aliasreciptje As MailAddress
        Dim senderobj As MailAddress
        Dim mlk As System.Net.Mail.MailMessage = Nothing
        Dim sbcclijst As String
        Dim sbodyfull As String
        Dim smediatype As String
        Dim instellingen As Configuration.KeyValueConfigurationCollection

        Try
            ' This path also goes through FINISH, so initmij runs and every setting given for this
            ' send is lost.
            If verifiedlic = False Then
                sreturn = "Geen geldige activeringscode gevonden."
                GoTo FINISH
            End If

            ' Errors in the numbered part are reported by the outer Catch with Erl, which gives
            ' the last numbered label passed, so the report shows the step that failed.
            serror = ""
10:         sreturn = ""
20:
30:
40:
50:
60:
70:         senderobj = New MailAddress(ssender, aliassender)
80:
90:         splitargs(x, lcountreciptje, ";", srecip)
100:        splitargs(saliassen, lcountaliasrecip, ";", aliasrecip)
110:        aliasreciptje = New MailAddress(x(0), alsbestaatindex(saliassen, 0, lcountaliasrecip))
120:        mlk = New System.Net.Mail.MailMessage(senderobj, aliasreciptje)
            ' The first address went into the constructor; the rest are added here with their
            ' aliases. An empty srecip gives an empty first address, which MailAddress rejects,
            ' and the outer Catch reports it.
            mlk.BodyEncoding = inleesbestandconversie
            If lcountreciptje > 1 Then
                For i = 1 To lcountreciptje - 1
                    aliasreciptje = New MailAddress(x(i), alsbestaatindex(saliassen, i, lcountaliasrecip))
                    mlk.To.Add(aliasreciptje)
                Next
            End If

130:        If Len(sreplyto) = 0 Then
140:            mlk.ReplyTo = senderobj
150:
            Else
160:            aliasreciptje = New MailAddress(sreplyto, sreplytoalias)
170:            mlk.ReplyTo = aliasreciptje
180:
            End If
190:        If Len(sattachments) > 0 Then
200:            splitargs(x, l3, "?", sattachments)
210:            For i = 0 To l3 - 1
220:                attachment = New System.Net.Mail.Attachment(x(i))
                    ' Attachment opens the file here, so a missing path raises an exception, which
                    ' the outer Catch reports before anything is sent.
                    attachment.ContentId = "att." & i
230:                mlk.Attachments.Add(attachment)
240:
260:
                Next
270:
            End If
390:        If Len(scc) > 0 Then
400:            splitargs(x, laantal, ";", scc)
410:            splitargs(saliassen, l3, ";", saliascc)
430:            If laantal > 0 Then
440:
450:            For i = 0 To laantal - 1
460:                aliasreciptje = New MailAddress(x(i), alsbestaatindex(saliassen, i, l3))
470:                mlk.CC.Add(aliasreciptje)
480:
                Next
490:
            End If
500:
            End If
            ' Builds "<a@x>, <b@y>, " and then cuts the last two characters, giving "<a@x>,
            ' <b@y>". The text is used only as a Bcc header in pickup mode.
            sbcclijst = ""
510:        If Len(sbcc) > 0 Then
520:            splitargs(x, laantal, ";", sbcc)
530:            splitargs(saliassen, l3, ";", saliasbcc)
550:            If laantal > 0 Then
560:                For i = 0 To laantal - 1
570:                    aliasreciptje = New MailAddress(x(i), alsbestaatindex(saliassen, i, l3))
                        sbcclijst = sbcclijst & "<" & x(i) & ">, "
580:                    mlk.Bcc.Add(aliasreciptje)
590:
                    Next
                    sbcclijst = Trim(Left(sbcclijst, Len(sbcclijst) - 2))
600:
                End If
610:
            End If
620:        If bmezelfinkopieren Then
630:            mlk.To.Add(senderobj)
640:
            End If
650:        mlk.Subject = ssubj
660:        If sbody <> "" Then
670:            mlk.Body = sbody
                mlk.IsBodyHtml = bhtmlmail
680:
            Else
                ' A read error returns at once and skips FINISH, so initmij does not run and the
                ' settings stay set.
                sbodyfull = GetFileContents(bodybestandslocatie, serror)
                If serror <> "" Then
                    sreturn = "Bestand: " & bodybestandslocatie & " niet gevonden."
                    mlk.Dispose()
                    Return sreturn
                End If
                sbodyZonderPlaatjes = sbodyfull
                sattachments = ""
                ParseHTMLSRCBody(sbodyfull)
                sbodynaSrc2intabody = sbodyfull
                ' The z-order step runs after cid rewriting, so it sees the rewritten src values.
                ' With firefoxzordercorrectie False and the option text set, this step is skipped
                ' entirely.
                If firefoxzordercorrectie Then
                    sbodyfull = ParseHTMLSRCZorder(sbodyfull, stringvoorbody, stringnabody)
                Else
                    If extrainstructies1 <> "GEENZINDEXCORRECTIEW2010" Then sbodyfull = ParseHTMLSRCZorder2(sbodyfull)
                End If
                sbody3 = sbodyfull
                changeallspecialcharacters(sbodyfull)
                sbody4 = sbodyfull
                ' With a text file, the message Body becomes that plain text and the HTML travels
                ' only as an alternate view. Without one, the HTML is both the Body and the HTML
                ' view.
                If Len(alternateviewbestand) > 0 Then
                    alt_bestand_val = AlternateView.CreateAlternateViewFromString(GetFileContents(alternateviewbestand, serror), New ContentType("text/plain; charset=" & inleesbestandconversie.WebName))
                    alt_bestand_val.TransferEncoding = transenc
                    If serror <> "" Then
                        sreturn = "Bestand: " & alternateviewbestand & " niet gevonden."
                        mlk.Dispose()
                        Return sreturn
                    End If
                    alt_bestand_val.ContentId = "alternate-txt"
                    mlk.Body = GetFileContents(alternateviewbestand, serror)
                    If serror <> "" Then
                        sreturn = "Bestand: " & alternateviewbestand & " niet gevonden."
                        mlk.Dispose()
                        Return sreturn
                    End If
                    mlk.IsBodyHtml = False
                Else
                    mlk.Body = sbodyfull
                    mlk.IsBodyHtml = True
                End If
                ' The charset comes from the reading encoding, for example "utf-8" after
                ' setinleesbestandconversie(2).
                alt_bestand_val_html = AlternateView.CreateAlternateViewFromString(sbodyfull, New ContentType("text/html; charset=" & inleesbestandconversie.WebName))
                alt_bestand_val_html.TransferEncoding = transenc
                alt_bestand_val_html.ContentId = "alternate-html"
                ' Any failure building the RTF view empties alternateviewbestandrtf. The view is
                ' then not added, and the RTF file is not deleted after the send.
                Try
                    If Len(alternateviewbestandrtf) > 0 Then
                        alt_bestand_val_rtf = AlternateView.CreateAlternateViewFromString(GetFileContents(alternateviewbestandrtf, serror), Encoding.ASCII, "text/richtext")
                        If serror <> "" Then
                            sreturn = "Bestand: " & alternateviewbestandrtf & " niet gevonden."
                            mlk.Dispose()
                            Return sreturn
                        End If
                        alt_bestand_val_rtf.TransferEncoding = transenc
                        alt_bestand_val_rtf.ContentId = "alternate-rtf"
                    End If
                Catch exrtf As Exception
                    alternateviewbestandrtf = ""
                End Try
                If Len(sattachments) > 0 Then
                    splitargs(x, l3, "?", sattachments)
                    For lteller = 0 To l3 - 1
                        smediatype = mediatypuit(x(lteller))
                        ' A ContentId is set only for known types, so a resource of unknown type
                        ' has no ID matching a cid. For known types the ID equals the cid text
                        ' written by checkreplacefile without "cid:" and quotes, e.g.
                        ' "att-pic.0.png@IXTETIA".
                        If smediatype = "unk" Then
                            attachmentresource = New System.Net.Mail.LinkedResource(x(lteller))
                        Else
                            attachmentresource = New System.Net.Mail.LinkedResource(x(lteller), smediatype)
                            attachmentresource.ContentId = "att-pic." & lteller & extensieuit(x(lteller)) & "@IXTETIA"
                            attachmentresource.ContentType = New ContentType(contenttypuit(x(lteller)) & "; name=""att-pic." & lteller & extensieuit(x(lteller)) & """")
                        End If
                        alt_bestand_val_html.LinkedResources.Add(attachmentresource)
                    Next
                End If
                ' The ID and name here use the same extensieuit result as replpass4, so "bg.JPG"
                ' gives "att-pic.BACKGROUND.JPG@IXTETIA" on both sides.
                If backgroundplaatjebestand <> "" Then
                    smediatype = mediatypuit(backgroundplaatjebestand)
                    If smediatype = "unk" Then
                        attachmentresource = New System.Net.Mail.LinkedResource(backgroundplaatjebestand)
                    Else
                        attachmentresource = New System.Net.Mail.LinkedResource(backgroundplaatjebestand, smediatype)
                        attachmentresource.ContentId = "att-pic.BACKGROUND" & extensieuit(backgroundplaatjebestand) & "@IXTETIA"
                        attachmentresource.ContentType = New ContentType(contenttypuit(backgroundplaatjebestand) & "; name=""att-pic.BACKGROUND" & extensieuit(backgroundplaatjebestand) & """")
                    End If
                    alt_bestand_val_html.LinkedResources.Add(attachmentresource)
                End If
                ' Views are added as text, HTML, then RTF. In multipart/alternative the later
                ' parts are meant as the richer ones, so this order ranks HTML above plain text.
                If Len(alternateviewbestand) > 0 Then mlk.AlternateViews.Add(alt_bestand_val)
                mlk.AlternateViews.Add(alt_bestand_val_html)
                If Len(alternateviewbestandrtf) > 0 Then mlk.AlternateViews.Add(alt_bestand_val_rtf)
700:
            End If
711:
712:
713:
714:
715:
716:        Select Case spriority
                Case "High"
717:                mlk.Priority = MailPriority.High
                Case "Low"
718:                mlk.Priority = MailPriority.Low
                Case Else
719:                mlk.Priority = MailPriority.Normal
            End Select
            ' Delivery notification is always set to OnFailure.
            mlk.DeliveryNotificationOptions = DeliveryNotificationOptions.OnFailure
            If ontvangstbevestiging Then mlk.Headers.Add("Disposition-Notification-To", ssender)
            ' When the MailKit connect or login below fails, the outer Catch reports the step and
            ' FINISH disposes both clients.
            smtp = New System.Net.Mail.SmtpClient(sserver, iport)
            ' Both clients are created for every send, though only one is used. nbeurt turns False
            ' once both exist, before the connect step. Each exit path then disposes both clients
            ' once and sets it back to True, so FINISH does not dispose them again.
            mailkitsmtp = New MailKit.Net.Smtp.SmtpClient()
            nbeurt = False
720:        If Not usemailkit Then
                ' For System.Net.Mail only the SSL flag is set here, and the connection is made in
                ' Send. MailKit connects now, with TLS from the start on 465 and STARTTLS on other
                ' ports whenever the server offers it.
                If iport = 465 Or iport = 587 Then smtp.EnableSsl = True
            Else
                If iport = 465 Then
                    mailkitsmtp.Connect(sserver, iport, MailKit.Security.SecureSocketOptions.SslOnConnect)
                Else
                    mailkitsmtp.Connect(sserver, iport, MailKit.Security.SecureSocketOptions.StartTlsWhenAvailable)
                End If
            End If
            ' Explicit credentials need both the password and the user name; a domain is used only
            ' when it is set, which also means System.Net.Mail.
            If WW_EMAIL <> "" And USER_EMAIL <> "" Then
                If DOMEIN_EMAIL <> "" Then
                    If Not usemailkit Then
                        smtp.Credentials = New NetworkCredential(USER_EMAIL, WW_EMAIL, DOMEIN_EMAIL)
                    Else
                        mailkitsmtp.Authenticate(USER_EMAIL, WW_EMAIL)
                    End If
                Else
                    If Not usemailkit Then
                        smtp.Credentials = New NetworkCredential(USER_EMAIL, WW_EMAIL)
                    Else
                        mailkitsmtp.Authenticate(USER_EMAIL, WW_EMAIL)
                    End If
                End If
            Else
                ' For one fixed server name, the login comes from the library's config file; any
                ' other server gets the default network credentials of the process.
                If sserver = "mail.vendor.example" Then
                    ' The account for this server is read from the appSettings of BelsaRio.dll.config
                    ' beside the library.
                    instellingen = Configuration.ConfigurationManager.OpenExeConfiguration(Me.GetType().Assembly.Location).AppSettings.Settings
                    If Not usemailkit Then
                        smtp.Credentials = New NetworkCredential(instellingen("USER_EMAIL").Value, instellingen("WW_EMAIL").Value)
                    Else
                        mailkitsmtp.Authenticate(instellingen("USER_EMAIL").Value, instellingen("WW_EMAIL").Value)
                    End If
                Else
                    If Not usemailkit Then
730:                    smtp.Credentials = CredentialCache.DefaultNetworkCredentials
                    Else
                        ' As System.Net.Mail does, the message goes out without a login when the
                        ' server has no authentication or refuses the default credentials.
                        Try
                            mailkitsmtp.Authenticate(CredentialCache.DefaultNetworkCredentials)
                        Catch exauth As Exception
                        End Try
                    End If
                End If
            End If
            ' In pickup mode no connection is made, and the header puts the BCC list into the
            ' written file.
            If Pickupdir <> "" Then
                If sbcclijst <> "" Then mlk.Headers.Add("Bcc", sbcclijst)
                smtp.EnableSsl = False
                smtp.DeliveryMethod = SmtpDeliveryMethod.SpecifiedPickupDirectory
                smtp.PickupDirectoryLocation = Pickupdir
            Else
                smtp.DeliveryMethod = SmtpDeliveryMethod.Network
            End If
            ' Debug folder name made from the message hash, the body path after maindir, and the
            ' current time, with ":" and "." turned into "_". For hash 1234 and body "b.htm" it
            ' starts "1234b_htm", followed by the time. Without debug, maindir is Nothing and the
            ' whole path is used.
            suniek = vervangenkarakter(".", "_", vervangenkarakter(":", "_", mlk.GetHashCode().ToString() & Right(bodybestandslocatie, Len(bodybestandslocatie) - Len(maindir)) & Now))
            sbody5 = mlk.Body
740:        Try
                If Not usemailkit Then
                    smtp.Send(mlk)
                Else
                    ' The explicit conversion builds a MimeKit message from the MailMessage, and
                    ' Disconnect(True) sends QUIT before the client is disposed.
                    mailkitsmtp.Send(CType(mlk, MimeKit.MimeMessage))
                    mailkitsmtp.Disconnect(True)
                End If
            Catch exsend As Exception
                sreturn = "Fout bij verzenden op regel 740 " & exsend.Message
                Try
                    ' InnerException is often Nothing; reading its Message then throws, and the
                    ' empty Catch lets that pass.
                    sreturn = sreturn & vbCrLf & " " & exsend.InnerException.Message
                Catch exinner As Exception
                End Try
                sreturn = sreturn & vbCrLf
                sreturn = sreturn & vbCrLf & "srecip = " & srecip
                sreturn = sreturn & vbCrLf & "ssender = " & ssender
                sreturn = sreturn & vbCrLf & "ssubj = " & ssubj
                sreturn = sreturn & vbCrLf & "sbody = " & sbody
                sreturn = sreturn & vbCrLf & "sserver = " & sserver
                sreturn = sreturn & vbCrLf & "bhtmlmail = " & bhtmlmail
                sreturn = sreturn & vbCrLf & "iport = " & iport
                sreturn = sreturn & vbCrLf & "bodybestandslocatie = " & bodybestandslocatie
                sreturn = sreturn & vbCrLf & "bmezelfinkopieren = " & bmezelfinkopieren
                sreturn = sreturn & vbCrLf & "aliasrecip = " & aliasrecip
                sreturn = sreturn & vbCrLf & "aliassender = " & aliassender
                sreturn = sreturn & vbCrLf & "scc = " & scc
                sreturn = sreturn & vbCrLf & "saliasbcc = " & saliasbcc
                sreturn = sreturn & vbCrLf & "sreplyto = " & sreplyto
                sreturn = sreturn & vbCrLf & "sreplytoalias = " & sreplytoalias
                sreturn = sreturn & vbCrLf & "sattachments = " & sattachments
                sreturn = sreturn & vbCrLf & "alternateviewbestand = " & alternateviewbestand
                sreturn = sreturn & vbCrLf & "alternateviewbestandrtf = " & alternateviewbestandrtf
                sreturn = sreturn & vbCrLf & "backgroundplaatjebestand = " & backgroundplaatjebestand
                sreturn = sreturn & vbCrLf & "delnotdelay = " & delnotdelay
                sreturn = sreturn & vbCrLf & "delnotfailure = " & delnotfailure
                sreturn = sreturn & vbCrLf & "delnotsuccess = " & delnotsuccess
                sreturn = sreturn & vbCrLf & "delnotnever = " & delnotnever
                sreturn = sreturn & vbCrLf & "delnotnone = " & delnotnone
                sreturn = sreturn & vbCrLf & "spriority = " & spriority
                Err.Clear()
                ' The send-error path disposes the clients here and jumps to FINISH, so the input
                ' files and the picture folder are not deleted.
                If Not nbeurt Then
                    Try
                        smtp.Dispose()
                        mailkitsmtp.Dispose()
                    Catch exdisp1 As Exception
                    End Try
                    nbeurt = True
                End If
                GoTo FINISH
            End Try
            ' Only the last linked resource and attachment are still held in these variables;
            ' mlk.Dispose below releases everything the message holds.
            If Not IsNothing(attachmentresource) Then attachmentresource.Dispose()
            attachmentresource = Nothing
            If Not IsNothing(attachment) Then attachment.Dispose()
            attachment = Nothing
            If Not IsNothing(alt_bestand_val) Then alt_bestand_val.Dispose()
            If Not IsNothing(alt_bestand_val_html) Then alt_bestand_val_html.Dispose()
            If Not IsNothing(alt_bestand_val_rtf) Then alt_bestand_val_rtf.Dispose()
750:        mlk.Dispose()
            If Not nbeurt Then
                Try
                    smtp.Dispose()
                    mailkitsmtp.Dispose()
                Catch exdisp2 As Exception
                End Try
                nbeurt = True
            End If
770:        alt_bestand_val_html = Nothing
780:        x = Nothing
800:        saliassen = Nothing
820:        smtp = Nothing
830:        aliasreciptje = Nothing
840:        senderobj = Nothing
            ' Clearing mlk keeps FINISH from disposing the message a second time.
            mlk = Nothing
        Catch exalgemeen As Exception
            sreturn = exalgemeen.Message
            sreturn = sreturn & vbCrLf & "Fout op regel: " & Erl()
            sreturn = sreturn & vbCrLf
            sreturn = sreturn & vbCrLf & "srecip = " & srecip
            sreturn = sreturn & vbCrLf & "ssender = " & ssender
            sreturn = sreturn & vbCrLf & "ssubj = " & ssubj
            sreturn = sreturn & vbCrLf & "sbody = " & sbody
            sreturn = sreturn & vbCrLf & "sserver = " & sserver
            sreturn = sreturn & vbCrLf & "bhtmlmail = " & bhtmlmail
            sreturn = sreturn & vbCrLf & "iport = " & iport
            sreturn = sreturn & vbCrLf & "bodybestandslocatie = " & bodybestandslocatie
            sreturn = sreturn & vbCrLf & "bmezelfinkopieren = " & bmezelfinkopieren
            sreturn = sreturn & vbCrLf & "aliasrecip = " & aliasrecip
            sreturn = sreturn & vbCrLf & "aliassender = " & aliassender
            sreturn = sreturn & vbCrLf & "scc = " & scc
            sreturn = sreturn & vbCrLf & "saliasbcc = " & saliasbcc
            sreturn = sreturn & vbCrLf & "sreplyto = " & sreplyto
            sreturn = sreturn & vbCrLf & "sreplytoalias = " & sreplytoalias
            sreturn = sreturn & vbCrLf & "sattachments = " & sattachments
            sreturn = sreturn & vbCrLf & "alternateviewbestand = " & alternateviewbestand
            sreturn = sreturn & vbCrLf & "alternateviewbestandrtf = " & alternateviewbestandrtf
            sreturn = sreturn & vbCrLf & "backgroundplaatjebestand = " & backgroundplaatjebestand
            sreturn = sreturn & vbCrLf & "delnotdelay = " & delnotdelay
            sreturn = sreturn & vbCrLf & "delnotfailure = " & delnotfailure
            sreturn = sreturn & vbCrLf & "delnotsuccess = " & delnotsuccess
            sreturn = sreturn & vbCrLf & "delnotnever = " & delnotnever
            sreturn = sreturn & vbCrLf & "delnotnone = " & delnotnone
            sreturn = sreturn & vbCrLf & "spriority = " & spriority
            Err.Clear()
            If Not nbeurt Then
                Try
                    smtp.Dispose()
                    mailkitsmtp.Dispose()
                Catch exdisp3 As Exception
                End Try
                nbeurt = True
            End If
            GoTo FINISH
        End Try
        ' Reached only after a successful send. The body file and both alternate files are
        ' deleted, and the picture folder is deleted or, in debug mode, moved into the debug
        ' folder.
        If bDEBUG Then createmap(maindir, suniek)
        If Len(alternateviewbestand) > 0 Then
            Try
                If bDEBUG Then
                    kopiebestand(alternateviewbestand, maindir & suniek)
                End If
                ' Deletion errors are swallowed, so a locked file stays on disk without any error
                ' reaching the caller.
                KillBestand3(alternateviewbestand)
            Catch exalt As Exception
                Err.Clear()
            End Try
        End If
        If Len(alternateviewbestandrtf) > 0 Then
            Try
                If bDEBUG Then
                    kopiebestand(alternateviewbestandrtf, maindir & suniek)
                End If
                KillBestand3(alternateviewbestandrtf)
            Catch exrtf2 As Exception
                Err.Clear()
            End Try
        End If
        If Len(bodybestandslocatie) > 0 Then
            Try
                If bDEBUG Then
                    kopiebestand(bodybestandslocatie, maindir & suniek)
                End If
                KillBestand3(bodybestandslocatie)
            Catch exbody As Exception
                Err.Clear()
            End Try
        End If
        If bDEBUG Then
            kopiefolder(maindir & suniek, plaatjesfolder)
        Else
            deldir(plaatjesfolder)
        End If
        If bDEBUG Then
            maakbestand(sbodyZonderPlaatjes, maindir & suniek, "body1.txt")
            maakbestand(sbodynaSrc2intabody, maindir & suniek, "body2.txt")
            maakbestand(sbody3, maindir & suniek, "body3.txt")
            maakbestand(sbody4, maindir & suniek, "body4.txt")
            maakbestand(sbody5, maindir & suniek, "body5.txt")
        End If
FINISH:
        ' Only a failed send reaches this point with the message still set; disposing it releases
        ' the attachment files.
        If Not IsNothing(mlk) Then mlk.Dispose()
        If Not nbeurt Then
            Try
                smtp.Dispose()
                mailkitsmtp.Dispose()
            Catch exdisp4 As Exception
            End Try
            nbeurt = True
        End If
        initmij()
        Return sreturn
    End Function

    ''' <summary>
    ''' Writes one body snapshot into the debug folder. The folder argument is ByRef, but callers
    ''' pass a joined expression, so maindir and suniek do not change.
    ''' </summary>
    Public Sub maakbestand(ByVal argbody As String, ByRef argdebugmap As String, ByVal argtxt As String)
        Dim exp As Exception
        Try
            If Right(argdebugmap, 1) <> "\" Then
                argdebugmap = argdebugmap & "\"
            End If
            SaveTextToFile(argbody, argdebugmap & argtxt)
        Catch exp
            MsgBox("a" & exp.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Moves the picture folder into the debug folder as "Plaatjes" rather than copying it. The
    ''' message box shows "1" or "2" to tell whether creating the DirectoryInfo or the move failed.
    ''' </summary>
    Public Sub kopiefolder(ByRef argdebugmap As String, ByVal argplaatjesfolder As String)
        Dim exp As Exception
        Dim argtypebestand As Object
        Dim p As DirectoryInfo
        argtypebestand = ""
        Try
            If Right(argdebugmap, 1) <> "\" Then
                argdebugmap = argdebugmap & "\"
            End If
            argtypebestand = "1"
            p = New DirectoryInfo(argplaatjesfolder)
            argtypebestand = "2"
            p.MoveTo(argdebugmap & "Plaatjes")
            p = Nothing
        Catch exp
            MsgBox("b" & exp.Message & " - " & argtypebestand)
        End Try
    End Sub


    ''' <summary>
    ''' Copies the file into the debug folder under its own name, found by cutting the directory
    ''' part off the path, and overwrites any file already there.
    ''' </summary>
    Public Sub kopiebestand(ByVal argalternateviewbestand As String, ByRef argdebugmap As String)
        Dim f As FileInfo
        Dim exp As Exception
        Dim sdirectory As String
        sdirectory = ""
        Try
            If Right(argdebugmap, 1) <> "\" Then
                argdebugmap = argdebugmap & "\"
            End If
            f = New FileInfo(argalternateviewbestand)
            If f.Exists Then
                sdirectory = f.DirectoryName
                If Right(sdirectory, 1) <> "\" Then
                    sdirectory = sdirectory & "\"
                End If
                System.IO.File.Copy(argalternateviewbestand, argdebugmap & Right(argalternateviewbestand, Len(argalternateviewbestand) - Len(sdirectory)), True)
            End If
            f = Nothing
        Catch exp
            MsgBox("c" & exp.Message & argalternateviewbestand & " - " & argdebugmap & Right(argalternateviewbestand, Len(argalternateviewbestand) - Len(sdirectory)))
        End Try
    End Sub

    ''' <summary>
    ''' CreateDirectory builds all missing parent folders and does nothing when the folder already
    ''' exists.
    ''' </summary>
    Public Sub createmap(ByVal argmaindir As String, ByVal argdebugmap As String)
        Dim exp As Exception
        Try
            System.IO.Directory.CreateDirectory(argmaindir & argdebugmap)
        Catch exp
            MsgBox("d" & exp.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Preview without sending: it returns the parsed body with entities applied, then a line break
    ''' and the "?"-joined picture list. It skips the z-order step and empties sattachments, so
    ''' files from setattachment are lost unless set again.
    ''' </summary>
    Public Function testbody() As String
        Dim s As String
        Dim s2 As String
        s2 = ""
        s = GetFileContents(bodybestandslocatie, s2)
        sattachments = ""
        ParseHTMLSRCBody(s)
        changeallspecialcharacters(s)
        Return s & vbCrLf & sattachments
    End Function


    Private Function cijfersenletters(ByVal s As String) As String
        Dim i As Integer
        Dim sreturn As String
        Dim ch As String
        sreturn = ""
        For i = 1 To Len(s)
            ch = Chr(asciiwaardenmetcijfer(Asc(Mid(s, i, 1))))
            sreturn = sreturn & ch
        Next
        Return sreturn
    End Function

    Private Function asciiwaardenmetcijfer(ByVal KeyAscii As Integer) As Integer
        If (KeyAscii > 64 And KeyAscii < 91) Or (KeyAscii > 96 And KeyAscii < 123) Or (KeyAscii > 47 And KeyAscii < 58) Then
            asciiwaardenmetcijfer = KeyAscii
        Else
            asciiwaardenmetcijfer = 95
        End If
    End Function
    Private Function GetSetting2(ByVal s As String, ByVal s2 As String, ByVal s3 As String, ByVal sdef As String) As String
        Dim ss As String
        Try
            If IsNothing(Registry.GetValue("HKEY_LOCAL_MACHINE\Software\" & s & "\" & s2, s3, sdef)) Then
                ss = ""
            Else
                ss = Registry.GetValue("HKEY_LOCAL_MACHINE\Software\" & s & "\" & s2, s3, sdef).ToString()
            End If
        Catch ex As Exception
            ss = ""
            Err.Clear()
        End Try
        Return ss
    End Function
    Private Function getsetsetting2(ByVal s As String, ByVal s2 As String, ByVal s3 As String, ByVal sdef As String) As String
        Dim sreturn As String
        sreturn = GetSetting2(s, s2, s3, "")
        If sreturn = "" Then
            savesetting2(s, s2, s3, sdef)
            Return sdef
        Else
            Return sreturn
        End If
    End Function
    Private Sub SetKeyValue(ByVal sKeyName As String, ByVal sValueName As String, ByVal vValueSetting As Object)
        Try
            Registry.SetValue("HKEY_LOCAL_MACHINE\" & sKeyName, sValueName, vValueSetting, RegistryValueKind.String)
        Catch ex As Exception
            Err.Clear()
        End Try

    End Sub
    Private Sub savesetting2(ByVal s1 As String, ByVal s2 As String, ByVal s3 As String, ByVal sval As Object)
        SetKeyValue("Software\" & s1 & "\" & s2, s3, sval)
    End Sub
    Private Function RechtsvanBackslash(ByVal s As String) As String
        If IsDBNull(InStr(1, s, "\")) Then
            RechtsvanBackslash = ""
            Exit Function
        End If
        If InStr(1, s, "\") > 0 Then
            RechtsvanBackslash = Trim(Right(s, Len(s) - InStr(1, s, "\") + 1))
        Else
            RechtsvanBackslash = ""
        End If
    End Function

    Private Function LinksvanBackslash(ByVal s As String) As String
        If IsDBNull(InStr(1, s, "\")) Then
            LinksvanBackslash = Trim(s)
            Exit Function
        End If
        If InStr(1, s, "\") > 0 Then
            LinksvanBackslash = Trim(Left(s, InStr(1, s, "\") - 1))
        Else
            LinksvanBackslash = Trim(s)
        End If
    End Function

    Private Function knip(ByVal s As String) As String
        If IsDBNull(InStr(1, s, "/")) Then
            knip = Trim(s)
            Exit Function
        End If
        If InStr(1, s, "/") > 0 Then
            knip = Trim(Left(s, InStr(1, s, "/") - 1))
        Else
            knip = Trim(s)
        End If
    End Function

    Private Function rechtsvanlaatstebackslash(ByVal s As String) As String
        Dim lpos As Long
        Dim sreturn As String
        sreturn = ""
        For lpos = Len(s) To 1 Step -1
            If Mid(s, lpos, 1) = "\" Then Exit For
            sreturn = Mid(s, lpos, 1) & sreturn
        Next
        Return sreturn
    End Function

    Private Function linksvanlaatstebackslash(ByVal s As String) As String
        Dim lpos As Long
        Dim sreturn As String
        Dim lbegin As Boolean
        sreturn = ""
        lbegin = False
        For lpos = Len(s) To 1 Step -1
            If Mid(s, lpos, 1) = "\" Then lbegin = True
            If lbegin Then sreturn = Mid(s, lpos, 1) & sreturn
        Next
        Return sreturn
    End Function

    Private Function filebestaat(ByVal s As String) As Boolean
        If xUCase(Dir(s)) = xUCase(rechtsvanlaatstebackslash(s)) Then
            filebestaat = True
        Else
            filebestaat = False
        End If
    End Function

    Private Function uniekefilenaam(ByVal s As String) As String
        Dim c As Long
        Dim sx As String
        c = 1
        sx = s
        Do While xUCase(Dir(sx)) = xUCase(rechtsvanlaatstebackslash(sx))
            sx = Left(s, Len(s) - 4) & c & Right(s, 4)
            c = c + 1
        Loop
        Return sx
    End Function

    Private Function xUCase(ByVal s As String) As String
        Return UCase(s)
    End Function

    Private Function laatstepositievan(ByVal soorsprong As String, ByVal s As String) As Long
        Dim l As Long
        Dim laatste As Long
        l = 1
        laatste = 0
        Do While l > 0
            l = cnullong(InStr(CInt(laatste + 1), soorsprong, s))
            If l > 0 Then laatste = l
        Loop
        Return laatste
    End Function

    Private Function eerstepositievan(ByVal soorsprong As String, ByVal s As String) As Long
        Return cnullong(InStr(1, soorsprong, s))
    End Function

    Private Sub knipopkarakter(ByVal soorsprong As String, ByVal s As String, ByRef soutlinks As String, ByRef soutrechts As String, ByVal eerstepos As Boolean)
        Dim lpos As Long
        If eerstepos Then
            lpos = eerstepositievan(soorsprong, s)
        Else
            lpos = laatstepositievan(soorsprong, s)
        End If
        If lpos = 0 Then
            soutlinks = soorsprong
            soutrechts = ""
        Else
            soutlinks = Left(soorsprong, lpos - 1)
            soutrechts = Right(soorsprong, Len(soorsprong) - lpos)
        End If
    End Sub
    ''' <summary>
    ''' ByRef: the caller's variable is also replaced, by 0 when the value is DBNull, Nothing or not
    ''' numeric, and by the Long otherwise.
    ''' </summary>
    Private Function cnullong(ByRef c) As Long
        If IsDBNull(c) Or Not IsNumeric(c) Or IsNothing(c) Then
            c = 0
        Else
            c = CLng(c)
        End If
        Return c
    End Function

    ''' <summary>
    ''' ByRef: the caller's variable becomes "" for DBNull or Nothing and its string form otherwise.
    ''' </summary>
    Private Function cnul(ByRef c) As String
        If IsDBNull(c) Or IsNothing(c) Then
            c = ""
        Else
            c = CStr(c)
        End If
        Return c
    End Function
    ''' <summary>
    ''' Guards against an empty path, which would point a DirectoryInfo at the working directory.
    ''' </summary>
    Public Sub deldir(ByVal s As String)
        'Als padnaam = "" dan niks doen!
        Dim d As DirectoryInfo
        If Trim(s) = "" Then Exit Sub
        d = New DirectoryInfo(s)
        killdirinfo(d)
        d = Nothing
    End Sub

    ''' <summary>
    ''' Depth-first: subfolders are removed first, then the remaining files, then the folder itself.
    ''' Any exception stops the work silently, so a locked file can leave part of the tree in place.
    ''' </summary>
    Public Sub killdirinfo(ByVal d As DirectoryInfo)
        Dim di As DirectoryInfo
        Dim f As FileSystemInfo
        Try
            If d.Exists Then
                For Each di In d.GetDirectories()
                    killdirinfo(di)
                Next
                For Each f In d.GetFileSystemInfos()
                    If f.Exists Then f.Delete()
                Next
                d.Delete()
            End If
        Catch ex As Exception
        End Try
        di = Nothing
        f = Nothing
    End Sub


    ''' <summary>
    ''' Deletes the file if it exists and swallows errors. Execution always falls into L0, so the
    ''' result is False even after a successful delete.
    ''' </summary>
    Private Function KillBestand3(ByVal s As String) As Boolean
        Dim x As FileInfo
        On Error GoTo L0
        x = New FileInfo(s)
        If x.Exists Then
            x.Delete()
        End If
        x = Nothing
L0:
        Err.Clear()
        Return False
    End Function

    Private Function KillBestand2_old(ByVal s As String) As Boolean
        On Error GoTo L0
        If Dir(s) = "" Then
            'Niks doen
        Else
            Kill(s)
            If Dir(s) <> "" Then
                Return False
            End If
        End If
        Return True
L0:
        Err.Clear()
        Return False
    End Function
    ' Simplest Method - Read entire file
    Private Function GetFileContents(ByVal FullPath As String, Optional ByRef ErrInfo As String = "") As String
        ' Reads the whole file with inleesbestandconversie. StreamReader still follows a
        ' byte-order mark when one is present. On failure it returns "" and puts the message in
        ' ErrInfo, which verzenden checks.
        Dim strContents As String
        Dim reader As StreamReader
        Try
            reader = New StreamReader(FullPath, inleesbestandconversie)
            strContents = reader.ReadToEnd()
            reader.Close()
            Return strContents
        Catch e As Exception
            ErrInfo = e.Message
        End Try
        Return ""
    End Function


    Private Function SaveTextToFile( _
   ByVal strData As String, _
   ByVal FullPath As String, _
   Optional ByVal ErrInfo As String = "") _
   As Boolean
        ' StreamWriter(path) overwrites the file and writes UTF-8 without a byte-order mark. The
        ' Boolean result reports failure.
        Dim bAns As Boolean = False
        Dim outStream As StreamWriter
        Try
            outStream = New StreamWriter(FullPath)
            outStream.Write(strData)
            outStream.Close()
            bAns = True
        Catch Ex As Exception
            ErrInfo = Ex.Message
        End Try
        Return bAns
    End Function

    Private Function DetermineIfFileExists(ByVal sFileName As String) As Boolean
        Dim fi As FileInfo
        fi = New FileInfo(sFileName)
        If Not (fi.Exists) Then
            DetermineIfFileExists = False
        Else
            DetermineIfFileExists = True
        End If
        fi = Nothing
    End Function
    Private Function DetermineIfDirectoryExists(ByVal sDirName As String) As Boolean
        Dim di As DirectoryInfo
        di = New DirectoryInfo(sDirName)
        If Not (di.Exists) Then
            Return False
        Else
            Return True
        End If
    End Function


    Private Sub EmbedImages()
        Dim email As New MailMessage
        email.From = New MailAddress("me@mycompany.com")
        email.To.Add("you@yourcompany.com")
        email.Subject = "This is an email"

        Dim plainView As AlternateView = AlternateView.CreateAlternateViewFromString("This is my plain text content, " _
            + "viewable by those clients that don't support html", _
        Nothing, System.Net.Mime.MediaTypeNames.Text.Plain)
        Dim htmlView As AlternateView = AlternateView.CreateAlternateViewFromString("Here is an embedded image." _
            + "<img src=cid:companylogo>", Nothing, System.Net.Mime.MediaTypeNames.Text.Html)

        Dim logo As New LinkedResource("c:\temp\logo.gif")
        logo.ContentId = "companylogo"

        htmlView.LinkedResources.Add(logo)
        email.AlternateViews.Add(plainView)
        email.AlternateViews.Add(htmlView)

        Dim smtp As New SmtpClient("127.0.0.1")
        smtp.Send(email)


    End Sub

    ''' <summary>
    ''' Receives text between two tags, such as "&gt;Hi é&lt;", strips the two brackets, converts
    ''' it, and puts them back. Tag names and attribute values are never matched, and text before
    ''' the first tag or after the last one is not converted.
    ''' </summary>
    Private Function xChangeChars(ByVal m As Match) As String
        Dim s As String
        Dim sretstring As String
        Dim ch() As Char
        Dim counter As Long
        s = m.ToString
        s = Left(s, Len(s) - 1)
        s = Right(s, Len(s) - 1)
        sretstring = ""
        ch = s.ToCharArray
        For counter = 0 To Len(s) - 1
            ' And binds tighter than Or, so codes 38 to 122 are kept, plus LF and CR. Everything
            ' else, including the space and "{", becomes a numeric entity. "&" (38) is kept, so
            ' existing entities survive. AscW gives the Unicode value.
            If AscW(ch(counter)) > 37 And AscW(ch(counter)) < 123 Or AscW(ch(counter)) = 10 Or AscW(ch(counter)) = 13 Then
                sretstring = sretstring & ch(counter)
            Else
                ' For example, "é" with code 233 gives "&#233;", and a space gives "&#32;".
                sretstring = sretstring & "&#" & AscW(ch(counter)) & ";"
            End If
        Next
        ch = Nothing
        Return ">" & sretstring & "<"
    End Function
    ''' <summary>
    ''' Turns on the entity conversion that runs on a body file after the z-order step.
    ''' </summary>
    Public Function sethtmlconversie(ByVal b As Boolean) As String
        Dim sreturn As String
        sreturn = ""
        specialhtmlchers = b
        Return sreturn
    End Function
    ''' <summary>
    ''' Numeric codes select the reading encoding, for example 2 for UTF-8 and 7 for ASCII. Any code
    ''' outside 1 to 7 gives the system default, like 5.
    ''' </summary>
    Public Function setinleesbestandconversie(ByVal b As Integer) As String
        Dim sreturn As String
        sreturn = ""
        Select Case b
            Case 1 : inleesbestandconversie = Encoding.UTF7
            Case 2 : inleesbestandconversie = Encoding.UTF8
            Case 3 : inleesbestandconversie = Encoding.UTF32
            Case 4 : inleesbestandconversie = Encoding.Unicode
            Case 5 : inleesbestandconversie = Encoding.Default
            Case 6 : inleesbestandconversie = Encoding.BigEndianUnicode
            Case 7 : inleesbestandconversie = Encoding.ASCII
            Case Else : inleesbestandconversie = Encoding.Default
        End Select
        Return sreturn
    End Function
    ''' <summary>
    ''' 1 Base64, 2 quoted-printable, 3 seven-bit, 4 Unknown; other values give quoted-printable.
    ''' </summary>
    Public Function settransenc(ByVal b As Integer) As String
        Dim sreturn As String
        sreturn = ""
        Select Case b
            Case 1 : transenc = System.Net.Mime.TransferEncoding.Base64
            Case 2 : transenc = System.Net.Mime.TransferEncoding.QuotedPrintable
            Case 3 : transenc = System.Net.Mime.TransferEncoding.SevenBit
            Case 4 : transenc = System.Net.Mime.TransferEncoding.Unknown
            Case Else : transenc = System.Net.Mime.TransferEncoding.QuotedPrintable
        End Select
        Return sreturn
    End Function
    ''' <summary>
    ''' The pattern "&gt;[^&lt;&gt;]*&lt;" picks each text run between a closing and an opening
    ''' bracket and hands it to xChangeChars.
    ''' </summary>
    Private Sub changeallspecialcharacters(ByRef stext As String)
        Dim rx As Regex
        If specialhtmlchers = True Then
            Dim s As String
            s = stext
            rx = New Regex(">[^<>]*<")
            stext = rx.Replace(s, AddressOf xChangeChars)
        End If
    End Sub

    Private Function CapText(ByVal m As Match) As String
        ' convert matched character to upper-case
        Dim x As String
        x = m.ToString()
        If [Char].IsLower(x(0)) Then
            Return [Char].ToUpper(x(0)) & x.Substring(1, x.Length - 1)
        Else
            Return x
        End If
    End Function

    Private Sub MainSamp()
        Dim text As String = "four score and seven years ago"
        Console.WriteLine("text=[" + text + "]")

        Dim rx As New Regex("\w+")
        Dim result As String = rx.Replace(text, AddressOf CapText)
        Console.WriteLine("result=[" + result + "]")

    End Sub
    ''' <summary>
    ''' Maps the lower-cased extension to a MIME type, so "logo.PNG" gives "image/png"; anything
    ''' else, including the ".1" used for no extension, gives "unk".
    ''' </summary>
    Private Function contenttypuit(ByVal s As String) As String
        Select Case LCase(extensieuit(s))
            Case ".jpg" : contenttypuit = "image/jpeg"
            Case ".jpeg" : contenttypuit = "image/jpeg"
            Case ".gif" : contenttypuit = "image/gif"
            Case ".png" : contenttypuit = "image/png"
            Case ".bmp" : contenttypuit = "image/bmp"
            Case ".js" : contenttypuit = "text/javascript"
            Case ".css" : contenttypuit = "text/css"
            Case Else : contenttypuit = "unk"
        End Select
    End Function
    ''' <summary>
    ''' Same mapping as contenttypuit. verzenden uses the "unk" result to skip setting a content ID
    ''' and type.
    ''' </summary>
    Private Function mediatypuit(ByVal s As String) As String
        Select Case LCase(extensieuit(s))
            Case ".jpg" : mediatypuit = "image/jpeg"
            Case ".jpeg" : mediatypuit = "image/jpeg"
            Case ".gif" : mediatypuit = "image/gif"
            Case ".png" : mediatypuit = "image/png"
            Case ".bmp" : mediatypuit = "image/bmp"
            Case ".js" : mediatypuit = "text/javascript"
            Case ".css" : mediatypuit = "text/css"
            Case Else : mediatypuit = "unk"
        End Select
    End Function

    ''' <summary>
    ''' Takes the text from the last dot to the end, keeping its case. "C:\p\bg.JPG" gives ".JPG",
    ''' and a name with no dot gives ".1". A dot in a folder name with an extensionless file, as in
    ''' "C:\a.b\f", gives ".b\f".
    ''' </summary>
    Private Function extensieuit(ByVal s As String) As String
        Dim rx As Regex
        rx = New Regex("\.[^.]*\z")
        extensieuit = rx.Match(s).ToString
        If extensieuit = "" Then extensieuit = ".1"
    End Function

    Private Function Crypt(ByVal s As String) As String
        Return Cript(s)
    End Function
    Private Function Cript(ByVal s As String) As String
        Dim i As Integer
        Dim scrip As String
        scrip = ""
        For i = 1 To Len(s)
            scrip = scrip & Conv(Mid(s, Len(s) - i + 1, 1))
        Next
        Cript = scrip
    End Function
    Private Function Conv(ByVal s As String) As String
        Select Case Asc(s)
            Case 99 : Conv = "<"
            Case 102 : Conv = "="
            Case 117 : Conv = ">"
            Case 109 : Conv = "?"
            Case 105 : Conv = "@"
            Case 101 : Conv = "A"
            Case 120 : Conv = "B"
            Case 100 : Conv = "C"
            Case 97 : Conv = "D"
            Case 104 : Conv = "E"
            Case 108 : Conv = "F"
            Case 113 : Conv = "G"
            Case 71 : Conv = "d"
            Case 98 : Conv = "h"
            Case 60 : Conv = "w"
            Case 68 : Conv = "y"
            Case 63 : Conv = "m"
            Case 65 : Conv = "i"
            Case 103 : Conv = "q"
            Case 64 : Conv = "e"
            Case 66 : Conv = "g"
            Case 106 : Conv = "l"
            Case 107 : Conv = "r"
            Case 61 : Conv = "p"
            Case 67 : Conv = "o"
            Case 110 : Conv = "k"
            Case 111 : Conv = "f"
            Case 112 : Conv = "b"
            Case 62 : Conv = "v"
            Case 114 : Conv = "t"
            Case 115 : Conv = "x"
            Case 116 : Conv = "u"
            Case 69 : Conv = "j"
            Case 118 : Conv = "c"
            Case 119 : Conv = "s"
            Case 70 : Conv = "z"
            Case 121 : Conv = "n"
            Case 122 : Conv = "a"
            Case Else
                Conv = s ' Voor dingen die niet veranderd kunnen worden.
        End Select
    End Function
    ''' <summary>
    ''' Maps one character through a fixed table; characters not in the table are returned
    ''' unchanged.
    ''' </summary>
    Private Function DeConv(ByVal s As String) As String
        Select Case Asc(s)
            Case 60 : DeConv = "c"
            Case 61 : DeConv = "f"
            Case 62 : DeConv = "u"
            Case 63 : DeConv = "m"
            Case 64 : DeConv = "i"
            Case 65 : DeConv = "e"
            Case 66 : DeConv = "x"
            Case 67 : DeConv = "d"
            Case 68 : DeConv = "a"
            Case 69 : DeConv = "h"
            Case 70 : DeConv = "l"
            Case 71 : DeConv = "q"
            Case 100 : DeConv = "G"
            Case 104 : DeConv = "b"
            Case 119 : DeConv = "<"
            Case 121 : DeConv = "D"
            Case 109 : DeConv = "?"
            Case 105 : DeConv = "A"
            Case 113 : DeConv = "g"
            Case 101 : DeConv = "@"
            Case 103 : DeConv = "B"
            Case 108 : DeConv = "j"
            Case 114 : DeConv = "k"
            Case 112 : DeConv = "="
            Case 111 : DeConv = "C"
            Case 107 : DeConv = "n"
            Case 102 : DeConv = "o"
            Case 98 : DeConv = "p"
            Case 118 : DeConv = ">"
            Case 116 : DeConv = "r"
            Case 120 : DeConv = "s"
            Case 117 : DeConv = "t"
            Case 106 : DeConv = "E"
            Case 99 : DeConv = "v"
            Case 115 : DeConv = "w"
            Case 122 : DeConv = "F"
            Case 110 : DeConv = "y"
            Case 97 : DeConv = "z"
            Case Else
                DeConv = s ' Voor dingen die niet veranderd kunnen worden.
        End Select
    End Function
    ''' <summary>
    ''' Reads the input from last character to first and maps each through DeConv.
    ''' </summary>
    Private Function DeCript(ByVal s As String) As String
        Dim i As Integer
        Dim scrip As String
        scrip = ""
        For i = 1 To Len(s)
            scrip = scrip & DeConv(Mid(s, Len(s) - i + 1, 1))
        Next
        DeCript = scrip
    End Function

    ''' <summary>
    ''' Decodes the code with DeCript and sets verifiedlic to whether the result contains a fixed
    ''' text with today's month, day and year written as plain numbers. Each call overwrites the
    ''' flag, so a later failed check also blocks sending.
    ''' </summary>
    Public Function lverify(ByVal s As String) As String
        Dim sreturn As String
        sreturn = ""
        Dim gdecript As String
        gdecript = DeCript(s)
        Dim rx As Regex
        rx = New Regex("iujhy" & Microsoft.VisualBasic.DateAndTime.Month(Now) & "ade" & Microsoft.VisualBasic.DateAndTime.Day(Now) & "xxp" & Microsoft.VisualBasic.DateAndTime.Year(Now) & "asdfg")

        verifiedlic = (rx.Match(gdecript).ToString() = "iujhy" & Microsoft.VisualBasic.DateAndTime.Month(Now) & "ade" & Microsoft.VisualBasic.DateAndTime.Day(Now) & "xxp" & Microsoft.VisualBasic.DateAndTime.Year(Now) & "asdfg")

        rx = Nothing
        Return sreturn
    End Function

    ''' <summary>
    ''' The body tag found by the Split is recovered through the length difference, because Split
    ''' drops the separator. Trace
    ''' "&lt;html&gt;&lt;body&gt;&lt;p&gt;Hi&lt;/p&gt;&lt;/body&gt;&lt;/html&gt;": x(0) is
    ''' "&lt;html&gt;" and the content is "&lt;p&gt;Hi&lt;/p&gt;". The content becomes
    ''' "&lt;/span&gt;&lt;p&gt;&lt;span&gt;Hi&lt;/span&gt;&lt;/p&gt;&lt;span&gt;", and after
    ''' wrapping and removing the empty spans the result is "
    ''' &lt;p&gt;&lt;span&gt;Hi&lt;/span&gt;&lt;/p&gt;  " between the body tags.
    ''' </summary>
    Private Function ParseHTMLSRCZorder(ByVal sbody As String, ByVal voorbod As String, ByVal afterbod As String) As String
        Dim sreturn As String
        Try
            sreturn = ""
            Dim rx As Regex
            Dim rx2 As Regex
            Dim rx3 As Regex
            Dim rx4 As Regex
            Dim rx5 As Regex
            rx = New Regex("<[ \t\r\n]*[Bb][Oo][Dd][Yy][^<>]*>")
            rx2 = New Regex("<[ \t\r\n]*/[Bb][Oo][Dd][Yy][^<>]*>")
            rx3 = New Regex("<[^<>]*>")
            rx4 = New Regex("<span></span>")
            rx5 = New Regex("<span>[ \t\r\n]*</span>")
            Dim sbelow As String
            ' Style block placed before the body tag that makes the listed elements relatively
            ' positioned with z-index 101.
            sbelow = "  <STYLE TYPE='text/css'> SPAN, DIV, TABLE, TD, TR, IMG, IFRAME, FRAME, A, H1, H2, H3, H4, H5, LI, UL, OL, FORM  " & _
                    " {position:relative;z-index:101   }  </STYLE>   "

            Dim s As String
            Dim x() As String
            Dim y2() As String

            s = sbody
            ' Without a body tag x has one element, so x(1) throws and the Catch returns the body
            ' unchanged; a missing closing body tag does the same.
            x = rx.Split(s, 2)

            Dim bodytag As String
            bodytag = Left(sbody, Len(sbody) - Len(x(1)))
            bodytag = Right(bodytag, Len(bodytag) - Len(x(0)))

            y2 = rx2.Split(x(1), 2)
            Dim rechts As String
            rechts = Left(x(1), Len(x(1)) - Len(y2(1)))
            rechts = Right(rechts, Len(rechts) - Len(y2(0)))

            s = rx3.Replace(y2(0), AddressOf plaatsspans)

            s = bodytag & voorbod & "<span> " & s & " </span> " & afterbod & rechts

            s = rx4.Replace(s, "")
            s = rx5.Replace(s, " ")

            sreturn = x(0) & sbelow & s & y2(1)

            rx = Nothing
            rx2 = Nothing
            rx3 = Nothing
            rx5 = Nothing
            rx4 = Nothing
            x = Nothing
            y2 = Nothing

        Catch ex As Exception
            sreturn = sbody
        End Try

        Return sreturn

    End Function
    ''' <summary>
    ''' Closes the open span before each tag and opens a new one after it, so text runs between tags
    ''' end up in spans. Any z-index inside the tag is adjusted first.
    ''' </summary>
    Private Function plaatsspans(ByVal m As Match) As String
        Dim re As Regex
        Dim s As String
        re = New Regex("z-index[  \t\r\n]*:[  \t\r\n]*-?[  \t\r\n]*\d[\d]*[ '"";]")

        s = m.ToString()
        Dim b As String
        b = re.Replace(s, AddressOf ophogenzorder)
        s = "</span>" & b & "<span>"

        re = Nothing
        Return s
    End Function
    ''' <summary>
    ''' Within one "z-index: n" match, rewrites only the number and keeps the character that ends
    ''' it.
    ''' </summary>
    Private Function ophogenzorder(ByVal m As Match) As String 'index+1 100
        Dim s As String
        Dim re As Regex
        Dim b As String
        re = New Regex("-?[  \t\r\n]*\d[\d]*[ '"";]")
        s = m.ToString()
        b = re.Replace(s, AddressOf ophogengetal)
        Return b
    End Function
    ''' <summary>
    ''' The last character, a space, quote or ";", is kept aside and put back. "5;" gives "105;" and
    ''' "-3'" gives "97'". Number text longer than 4 characters gives "99" unless the option text is
    ''' "GEENZINDEXCORRECTIEW2010", in which case "12345;" gives "12445;". Values of 2 or more end
    ''' above the 101 from the style block.
    ''' </summary>
    Private Function ophogengetal(ByVal m As Match) As String
        Dim s As String
        Dim limbo As String
        s = m.ToString()
        limbo = Right(s, 1)
        s = Left(s, Len(s) - 1)
        If extrainstructies1 <> "GEENZINDEXCORRECTIEW2010" Then
            If s.Length > 4 Then
                Return 99 & limbo
            Else
                Return (CLng(s) + 100) & limbo
            End If
        Else
            Return (CLng(s) + 100) & limbo
        End If
    End Function

    ''' <summary>
    ''' Wraps every tag in the whole document, head included, in span breaks, with no body split and
    ''' no outer span.
    ''' </summary>
    Private Function ParseHTMLSRCZorder2(ByVal sbody As String) As String
        Dim sreturn As String

        Try
            sreturn = ""
            Dim rx3 As Regex
            rx3 = New Regex("<[^<>]*>")
            Dim s As String = sbody
            s = rx3.Replace(sbody, AddressOf plaatsspans2)
            sreturn = s
            rx3 = Nothing
        Catch ex As Exception
            sreturn = sbody
        End Try

        Return sreturn

    End Function

    ''' <summary>
    ''' Same span wrapping as plaatsspans, but z-index values go through ophogenzorder2.
    ''' </summary>
    Private Function plaatsspans2(ByVal m As Match) As String
        Dim re As Regex
        Dim s As String
        re = New Regex("z-index[  \t\r\n]*:[  \t\r\n]*-?[  \t\r\n]*\d[\d]*[ '"";]")

        s = m.ToString()
        Dim b As String
        b = re.Replace(s, AddressOf ophogenzorder2)
        s = "</span>" & b & "<span>"

        re = Nothing
        Return s
    End Function
    ''' <summary>
    ''' Within one z-index match, passes only the number and its ending character to ophogengetal2.
    ''' </summary>
    Private Function ophogenzorder2(ByVal m As Match) As String
        Dim s As String
        Dim re As Regex
        Dim b As String
        re = New Regex("-?[  \t\r\n]*\d[\d]*[ '"";]")
        s = m.ToString()
        b = re.Replace(s, AddressOf ophogengetal2)
        Return b
    End Function
    ''' <summary>
    ''' Number text longer than 4 characters becomes -1 and anything shorter stays as is. "99999;"
    ''' gives "-1;", and "5;" stays "5;".
    ''' </summary>
    Private Function ophogengetal2(ByVal m As Match) As String
        Dim s As String
        Dim limbo As String
        s = m.ToString()
        limbo = Right(s, 1)
        s = Left(s, Len(s) - 1)
        If s.Length > 4 Then
            Return -1 & limbo
        Else
            Return s & limbo
        End If
    End Function

End Class

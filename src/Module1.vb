' Appends one ledger entry, built from a fixed-position command line, to a monthly random-access
' ledger file and then ends the program. Main parses the command line into the shared ledrec0
' record. It reads the company table from Util.fil in the current directory and uses the company
' digit to pick a business name and network folder. LoadNetPath then sets the shared NetPath
' prefix. Main counts the existing ledger records and appends ledrec0 after them. Every file
' access goes through file number 1, so each open is closed before the next one starts.
Imports System.IO
Module Module1
    Public bizName As String
    Public NetPath As String
    ''' <summary>
    ''' Layout of the Util.fil record: a 20-character header, then five 25-character business names,
    ''' each paired with a 100-character folder path; company digit N selects BnameN0 and BpathN0.
    ''' </summary>
    Structure Utilfil
        <VBFixedString(1)>
        Dim EmgNum0 As String
        <VBFixedString(15)>
        Dim serialNum0 As String
        <VBFixedString(2)>
        Dim ComputerNum0 As String
        <VBFixedString(1)>
        Dim CompanyNum0 As String
        <VBFixedString(1)>
        Dim windowsXP0 As String
        <VBFixedString(25)>
        Dim Bname10 As String
        <VBFixedString(100)>
        Dim Bpath10 As String
        <VBFixedString(25)>
        Dim Bname20 As String
        <VBFixedString(100)>
        Dim Bpath20 As String
        <VBFixedString(25)>
        Dim Bname30 As String
        <VBFixedString(100)>
        Dim Bpath30 As String
        <VBFixedString(25)>
        Dim Bname40 As String
        <VBFixedString(100)>
        Dim Bpath40 As String
        <VBFixedString(25)>
        Dim Bname50 As String
        <VBFixedString(100)>
        Dim Bpath50 As String


    End Structure


    ''' <summary>
    ''' The field widths add up to 256, which equals ledln, so one FilePut fills exactly one
    ''' random-file record; any width change must be matched in ledln and in existing .led files.
    ''' </summary>
    Structure ledrec
        <VBFixedString(5)>
        Dim recnum0 As String
        <VBFixedString(3)>
        Dim cat0 As String
        <VBFixedString(2)>
        Dim mon0 As String
        <VBFixedString(4)>
        Dim year0 As String
        <VBFixedString(2)>
        Dim day0 As String
        <VBFixedString(30)>
        Dim nam0 As String
        <VBFixedString(30)>
        Dim dis0 As String
        <VBFixedString(12)>
        Dim inv0 As String
        <VBFixedString(10)>
        Dim chk0 As String
        <VBFixedString(2)>
        Dim BANK0 As String
        <VBFixedString(1)>
        Dim bkrec0 As String
        <VBFixedString(12)>
        Dim RecTot0 As String
        <VBFixedString(12)>
        Dim RecPer0 As String
        <VBFixedString(12)>
        Dim order0 As String
        <VBFixedString(8)>
        Dim remit0 As String
        <VBFixedString(8)>
        Dim deposit0 As String
        <VBFixedString(10)>
        Dim tax0 As String
        <VBFixedString(6)>
        Dim crdate0 As String
        <VBFixedString(25)>
        Dim bankname0 As String
        <VBFixedString(28)>
        Dim branchdep0 As String
        <VBFixedString(28)>
        Dim accountdep0 As String
        <VBFixedString(1)>
        Dim locktag0 As String
        <VBFixedString(5)>
        Dim araynum0 As String
    End Structure
    Public ledrec0 As ledrec
    Public ledln As Integer = 256
    Public lednum As Integer
    Public ledENDI As Integer
    Public company As String
    Public utln As Integer = 704
    Public Utilfile0 As Utilfil
    Public Sub main()

        ' Layout: 1 company, 2-4 category, 5-6 bank, 7-8 day, 9-10 month, 11-14 year, 15-26 total,
        ' 27-36 tax, 37-46 cheque, 47-76 name, which is why 76 characters is the minimum.
        If Len(Command()) < 76 Then
            MsgBox("Command Line to Ledger export is to short 76 " & Len(Command()), MsgBoxStyle.Critical + MsgBoxStyle.SystemModal) : End
        End If
        company = Mid(Command(), 1, 1)
        ' Val gives 0 for "0", a space or a letter, so any of these falls back to company 1; the
        ' bank number on the next lines defaults the same way.
        If Val(company) = 0 Then company = "1"
        ledrec0.cat0 = Mid(Command(), 2, 3)
        ledrec0.BANK0 = Mid(Command(), 5, 2)
        If Val(ledrec0.BANK0) = 0 Then ledrec0.BANK0 = "1"


        ledrec0.day0 = Mid(Command(), 7, 2)
        ledrec0.mon0 = Mid(Command(), 9, 2)
        ledrec0.year0 = Mid(Command(), 11, 4)
        ledrec0.RecTot0 = Mid(Command(), 15, 12)
        ledrec0.tax0 = Mid(Command(), 27, 10)
        ledrec0.chk0 = Mid(Command(), 37, 10)
        ledrec0.nam0 = Mid(Command(), 47, 30)
        ledrec0.dis0 = " "
        ledrec0.inv0 = "        "
        ledrec0.bkrec0 = "0"
        ledrec0.RecPer0 = "0  "
        ledrec0.order0 = " "
        ledrec0.remit0 = " "
        ledrec0.deposit0 = " "
        ' Year followed by month, giving the six characters that crdate0 holds.
        ledrec0.crdate0 = ledrec0.year0 & ledrec0.mon0
        ledrec0.bankname0 = " "
        ledrec0.branchdep0 = " "
        ledrec0.accountdep0 = " "
        ledrec0.locktag0 = "0"

        ledrec0.araynum0 = " "
        ' Reads record 1 with typ 2 before NetPath is set, because loadNoPath opens Util.fil
        ' relative to the current directory.
        loadNoPath("Util.fil", 0, 1, 2, utln)
        ' A company value outside 1 to 5 matches no branch, so NetPath keeps its initial value and
        ' the ledger is opened relative to the current directory.
        If Val(company) = 1 Then
            LoadNetPath(Trim(Utilfile0.Bpath10))
            bizName = Trim(Utilfile0.Bname10)


        End If

        If Val(company) = 2 Then
            LoadNetPath(Trim(Utilfile0.Bpath20))
            bizName = Trim(Utilfile0.Bname20)
        End If
        If Val(company) = 3 Then
            LoadNetPath(Trim(Utilfile0.Bpath30))
            bizName = Trim(Utilfile0.Bname30)
        End If
        If Val(company) = 4 Then
            LoadNetPath(Trim(Utilfile0.Bpath40))
            bizName = Trim(Utilfile0.Bname40)
        End If
        If Val(company) = 5 Then
            LoadNetPath(Trim(Utilfile0.Bpath50))
            bizName = Trim(Utilfile0.Bname50)
        End If

        ' Type 0 only counts the records already in the file; the monthly name is the month, a
        ' hyphen, the year and ".led".
        loadone(ledrec0.mon0 & "-" & ledrec0.year0 & ".led", ledENDI, 0, 0, ledln)
        ledENDI = ledENDI + 1
        lednum = ledENDI
        ledrec0.recnum0 = lednum.ToString
        loadone(ledrec0.mon0 & "-" & ledrec0.year0 & ".led", ledENDI, lednum, 2, ledln)
        End
    End Sub
    ''' <summary>
    ''' Opens the ledger under NetPath with an exclusive lock and returns the record count through
    ''' endi; typ 1 reads record rcnum into ledrec0, and typ 2 appends ledrec0.
    ''' </summary>
    Public Sub loadone(ByVal openname As String, ByRef endi As Integer, ByVal rcnum As Integer, ByVal typ As Integer, ByVal ln As Integer)

        Dim ctr As Integer

        On Error GoTo note
        FileOpen(1, NetPath & openname, OpenMode.Random, OpenAccess.Default, OpenShare.LockReadWrite, ln)
        ' Count is the file length divided by the record length and rounded: 2560/256 gives 10,
        ' and 2600/256 = 10.16 also gives 10.
        endi = Val(Format(LOF(1) / ln, "0"))
        If typ = 1 Then FileGet(1, ledrec0, rcnum) '1 = returns       
        ' Type 2 appends after the records counted under this open's lock, so a count taken by an
        ' earlier open that another export has since outgrown, or that failed, overwrites nothing.
        If typ = 2 Then rcnum = endi + 1 : ledrec0.recnum0 = rcnum.ToString
        If typ = 2 Then FilePut(1, ledrec0, rcnum) '2 = puts
        FileClose(1)
        Exit Sub

note:
        ' Error 70 (permission denied) is raised while another process holds the lock; after a
        ' busy-wait, Resume re-runs the failing statement, and this repeats for as long as the
        ' lock persists.
        If Err.Number = 70 Then              'don't allow deadlock
            For ctr = 1 To 1000000
            Next
            Resume
        End If
        FileClose(1)
        ' Any other error reports a count of zero through the ByRef endi, so main then numbers the
        ' entry as record 1.
        endi = 0
        MsgBox(openname & " Record could not be loaded " & Str(Err.Number) & " - " & Err.Description)

    End Sub
    ''' <summary>
    ''' Same locking and retry scheme as loadone, but it opens the bare file name and, for typ 2,
    ''' reads record rcnum into Utilfile0.
    ''' </summary>
    Public Sub loadNoPath(ByVal openname As String, ByRef endi As Integer, ByRef rcnum As Integer, ByVal typ As Integer, ByVal ln As Integer)

        Dim ctr As Integer
        On Error GoTo note
        FileOpen(1, openname, OpenMode.Random, OpenAccess.Default, OpenShare.LockReadWrite, ln)
        endi = Val(Format(LOF(1) / ln, "0"))
        If typ = 2 Then FileGet(1, Utilfile0, rcnum) '2 = returns       
        FileClose(1)
        Exit Sub

note:

        If Err.Number = 70 Then              'don't allow deadlock
            For ctr = 1 To 1000000
            Next
            Beep()
            Resume
        End If
        FileClose(1)
        endi = 0
        MsgBox(openname & " Record could not be loaded " & Str(Err.Number) & " - " & Err.Description)

    End Sub

    ''' <summary>
    ''' Accepts a folder only if catnames.fil exists inside it, adding a trailing backslash first;
    ''' if the file is missing or the path throws, it warns the user and leaves NetPath empty.
    ''' </summary>
    Public Sub LoadNetPath(ByVal pathnew As String)
        'Checks to see if the network path is good and changes the path if needed.
        On Error GoTo note
        Dim File0 As FileInfo
        pathnew = Trim(pathnew)
        If Right(pathnew, 1) <> "\" Then
            pathnew = pathnew & "\"
        End If
        File0 = New System.IO.FileInfo(pathnew & "catnames.fil")
        ' This branch has no Exit Sub, so it falls through into the warning below.
        If Not File0.Exists Then         ' if net not found 
            NetPath = ""

        Else
            NetPath = pathnew
            Exit Sub
        End If

note:
        ' Closes every open file before the dialog is shown; choosing No ends the program.
        Reset()
        If MsgBox(NetPath & vbCr & "Files were not found or Network not found. " & vbCr & "Press YES to fix or change" & vbCr & "Press NO to exit", MsgBoxStyle.Critical + MsgBoxStyle.YesNo + MsgBoxStyle.SystemModal, "Invalid Path or Network Path") = MsgBoxResult.No Then End
        MsgBox("Network path has been set but not saved to the Bizz Wizz Folder " & vbCr & CurDir() & vbCr & "PLEASE Check Company Setups.", MsgBoxStyle.Critical + MsgBoxStyle.Question + MsgBoxStyle.SystemModal)
        ' An empty NetPath makes the later ledger opens resolve against the current directory.
        NetPath = ""
    End Sub

End Module

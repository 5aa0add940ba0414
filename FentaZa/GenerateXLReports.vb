Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data.OleDb
Imports System.Web.Mail
Imports Microsoft.Reporting.WebForms
Imports GemBox.Spreadsheet


Partial Public Class GenerateXLReport

#Region "REPORT FUNCTIONS"
    ''' <summary>
    ''' Turns a raw SQL-style filter or sort clause into a readable caption by running it through a
    ''' long, fixed sequence of ordinal, case-sensitive String.Replace calls, with the result built
    ''' in the implicit function-name variable and returned when the function ends. Each step works
    ''' on the output of the steps before it, so the order is part of the logic: operators are
    ''' reworded only after "=" becomes ": ", and match-all conditions are dropped only after field
    ''' names have been recapitalised. Replace matches substrings anywhere, not just whole words. A
    ''' Nothing argument throws on the first call.
    ''' </summary>
    Public Function cleanReportText(ByVal ReportText As String) As String

        ' Any occurrence is removed, not just a leading keyword; " and " becomes one space, so the
        ' conditions end up separated by spaces.
        cleanReportText = ReportText.Replace("where ", "")
        cleanReportText = cleanReportText.Replace(" and ", " ")
        cleanReportText = cleanReportText.Replace("order by ", "")
        ' Both lower and upper case prefixes are listed because Replace is case-sensitive; a
        ' mixed-case prefix such as "Customer." stays as it is.
        cleanReportText = cleanReportText.Replace("customer.", "")
        cleanReportText = cleanReportText.Replace("product.", "")
        cleanReportText = cleanReportText.Replace("pbo-pbstrans", "")
        cleanReportText = cleanReportText.Replace("PBO-PBSTRANS", "")
        cleanReportText = cleanReportText.Replace("pbstrans.", "")
        cleanReportText = cleanReportText.Replace("lostsales.", "")
        cleanReportText = cleanReportText.Replace("supplier.", "")
        cleanReportText = cleanReportText.Replace("csgnstat.", "")
        cleanReportText = cleanReportText.Replace("prodcsgn.", "")

        cleanReportText = cleanReportText.Replace("CUSTOMER.", "")
        cleanReportText = cleanReportText.Replace("PRODUCT.", "")
        cleanReportText = cleanReportText.Replace("PBSTRANS.", "")
        cleanReportText = cleanReportText.Replace("LOSTSALES.", "")
        cleanReportText = cleanReportText.Replace("SUPPLIER.", "")

        ' This must run before the bare "PBO-STKTRANS" removal below, or the prefix would be
        ' stripped first and the ".REFERENCE" tail would be left behind; for example
        ' "PBO-STKTRANS.REFERENCE='A1'" becomes "CustCode: 'A1'" by the end.
        cleanReportText = cleanReportText.Replace("PBO-STKTRANS.REFERENCE", "CustCode")
        cleanReportText = cleanReportText.Replace("PBO-STKTRANS", "")
        cleanReportText = cleanReportText.Replace("PBO-PBSTRANS", "")
        cleanReportText = cleanReportText.Replace("pbo-stktrans.reference", "CustCode")
        cleanReportText = cleanReportText.Replace("pbo-stktrans", "")
        cleanReportText = cleanReportText.Replace("pbo-pbstrans", "")

        ' These run after the "pbo-stktrans" lines, so those longer names are already gone and
        ' only plain "stktrans." prefixes are still matched here.
        cleanReportText = cleanReportText.Replace("stktrans.", "")
        cleanReportText = cleanReportText.Replace("STKTRANS.", "")

        cleanReportText = cleanReportText.Replace("CSGNSTAT.", "")
        cleanReportText = cleanReportText.Replace("PRODCSGN.", "")


        cleanReportText = cleanReportText.Replace("coinv.", "")
        cleanReportText = cleanReportText.Replace("COINV.", "")

        cleanReportText = cleanReportText.Replace("soinv.", "")
        cleanReportText = cleanReportText.Replace("SOINV.", "")

        cleanReportText = cleanReportText.Replace("KIT.", "")
        cleanReportText = cleanReportText.Replace("kit.", "")

        cleanReportText = cleanReportText.Replace("mechperf.", "")
        cleanReportText = cleanReportText.Replace("MECHPERF.", "")

        cleanReportText = cleanReportText.Replace("prostdate", "PromoStart")
        ' The trailing space is consumed, so "profindate >= x" becomes "PromoFinish>= x".
        cleanReportText = cleanReportText.Replace("profindate ", "PromoFinish")

        cleanReportText = cleanReportText.Replace("""", "")

        cleanReportText = cleanReportText.Replace("(", "")
        cleanReportText = cleanReportText.Replace(")", "")


        ' Every "=" gets a following space, so "total>=5" becomes "total>: 5"; the next two lines
        ' turn that back into "total>= 5", and the one after gives "Total>= 5".
        cleanReportText = cleanReportText.Replace("=", ": ")
        '' for < or > 
        cleanReportText = cleanReportText.Replace(">:", ">=")
        cleanReportText = cleanReportText.Replace("<:", "<=")
        cleanReportText = cleanReportText.Replace("total", "Total")


        cleanReportText = cleanReportText.Replace("datevalue", "")

        ' These must come before the bare "date" forms, or "duedate >=" would become "dueFrom ";
        ' they also need the space before the operator, and they run before "duedate" is
        ' capitalised below.
        cleanReportText = cleanReportText.Replace("duedate >=", "From ")
        cleanReportText = cleanReportText.Replace("duedate <=", " To ")

        cleanReportText = cleanReportText.Replace("date >=", "From ")
        cleanReportText = cleanReportText.Replace("date <=", " To ")

        cleanReportText = cleanReportText.Replace("#", "")
        ' This is a single non-overlapping pass, so four spaces become two and three become two;
        ' runs of spaces are not fully collapsed.
        cleanReportText = cleanReportText.Replace("  ", " ")

        ' Only lowercase month abbreviations between slashes are matched; a day/month/year value
        ' comes out with spaces around the capitalised month.
        cleanReportText = cleanReportText.Replace("/jan/", " Jan ")
        cleanReportText = cleanReportText.Replace("/feb/", " Feb ")
        cleanReportText = cleanReportText.Replace("/mar/", " Mar ")
        cleanReportText = cleanReportText.Replace("/apr/", " Apr ")
        cleanReportText = cleanReportText.Replace("/may/", " May ")
        cleanReportText = cleanReportText.Replace("/jun/", " Jun ")
        cleanReportText = cleanReportText.Replace("/jul/", " Jul ")
        cleanReportText = cleanReportText.Replace("/aug/", " Aug ")
        cleanReportText = cleanReportText.Replace("/sep/", " Sep ")
        cleanReportText = cleanReportText.Replace("/oct/", " Oct ")
        cleanReportText = cleanReportText.Replace("/nov/", " Nov ")
        cleanReportText = cleanReportText.Replace("/dec/", " Dec ")

        cleanReportText = cleanReportText.Replace("DUEDATE", "DueDate")
        cleanReportText = cleanReportText.Replace("duedate", "DueDate")
        cleanReportText = cleanReportText.Replace("TRNTYPE", "TrnType")
        cleanReportText = cleanReportText.Replace("trntype", "TrnType")
        cleanReportText = cleanReportText.Replace("GRPCODE", "GrpCode")
        cleanReportText = cleanReportText.Replace("grpcode", "GrpCode")
        ' This hits "part" inside any longer word as well, since no word boundary is checked.
        cleanReportText = cleanReportText.Replace("PART", "Part")
        cleanReportText = cleanReportText.Replace("part", "Part")
        cleanReportText = cleanReportText.Replace("SUBGROUP", "SubGroup")
        cleanReportText = cleanReportText.Replace("subgroup", "SubGroup")
        cleanReportText = cleanReportText.Replace("PREFSUPP", "PrefSupp")
        cleanReportText = cleanReportText.Replace("prefsupp", "PrefSupp")
        cleanReportText = cleanReportText.Replace("CUSTCODE", "CustCode")
        cleanReportText = cleanReportText.Replace("custcode", "CustCode")
        cleanReportText = cleanReportText.Replace("SUPPCODE", "SuppCode")
        cleanReportText = cleanReportText.Replace("suppcode", "SuppCode")
        cleanReportText = cleanReportText.Replace("gp%", " GP%")
        ' "area = area" becomes "area :  area" at the "=" step and then "area : area" after the
        ' double spaces are collapsed, so this removes a condition that compares the field with
        ' itself.
        cleanReportText = cleanReportText.Replace("area : area", "")
        cleanReportText = cleanReportText.Replace("area :", "Area :")
        ' The comparisons against '.' are dropped from the caption; this relies on the Part,
        ' CustCode and SuppCode capitalisation done above.
        cleanReportText = cleanReportText.Replace("Part >'.'", "").Replace("Part > '.'", "")
        cleanReportText = cleanReportText.Replace("CustCode >'.'", "").Replace("CustCode > '.'", "")
        cleanReportText = cleanReportText.Replace("SuppCode >'.'", "").Replace("SuppCode > '.'", "")
        ' Any text ending in "p." or "pc." loses those characters, wherever it appears.
        cleanReportText = cleanReportText.Replace("pc.", "").Replace("p.", "")

        '' Camel case etc
        cleanReportText = cleanReportText.Replace("instkqty", "InStkQty")
        cleanReportText = cleanReportText.Replace("DGCODE", "DGCode")

        ' Needed because only "area :" was capitalised earlier, so both cases of this comparison
        ' can still be present.
        cleanReportText = cleanReportText.Replace("Area > '.'", "").Replace("area > '.'", "")
        cleanReportText = cleanReportText.Replace("Area >'.'", "").Replace("area >'.'", "")
        ' Only lowercase two-letter codes wrapped in single quotes are uppercased; unquoted ones
        ' are left alone.
        cleanReportText = cleanReportText.Replace("'co'", "'CO'")
        cleanReportText = cleanReportText.Replace("'bo'", "'BO'")
        cleanReportText = cleanReportText.Replace("'ie'", "'IE'")
        cleanReportText = cleanReportText.Replace("'so'", "'SO'")
        cleanReportText = cleanReportText.Replace("'qt'", "'QT'")
        cleanReportText = cleanReportText.Replace("'cr'", "'CR'")
        cleanReportText = cleanReportText.Replace("'gi'", "'GI'")
        cleanReportText = cleanReportText.Replace(",id,", ",ID,")
        ' This catches "id," at the start of a list, where no leading comma exists for the line
        ' above to match.
        cleanReportText = cleanReportText.Replace("id,", "ID,")
        cleanReportText = cleanReportText.Replace("selectyn", "SelectYN")
        ' Booleans are matched only right after the ": " produced by the "=" step.
        cleanReportText = cleanReportText.Replace(": true", ": True")
        cleanReportText = cleanReportText.Replace(": false", ": False")

        ''gledger reports
        cleanReportText = cleanReportText.Replace("gltrn.", "")
        cleanReportText = cleanReportText.Replace("GLTRN.", "")

        cleanReportText = cleanReportText.Replace("gledger.", "")
        cleanReportText = cleanReportText.Replace("GLEDGER.", "")
        cleanReportText = cleanReportText.Replace("glcode", "GLCode")
        cleanReportText = cleanReportText.Replace("GLCODE", "GLCode")

        cleanReportText = cleanReportText.Replace("MONTHGLTRN.DueDate", "Month")
        ' Traced: "MONTHGLTRN.DUEDATE" became "MONTHGLTRN.DueDate" at the DUEDATE step and then
        ' "MONTHDueDate" once "GLTRN." was stripped, so this line is the one that yields "Month".
        cleanReportText = cleanReportText.Replace("MONTHDueDate", "Month")
        cleanReportText = cleanReportText.Replace("month.DueDate", "Month")

        cleanReportText = cleanReportText.Replace("BATCH", "Batch")
        cleanReportText = cleanReportText.Replace("batch", "Batch")
        cleanReportText = cleanReportText.Replace("BANKCTRL", "BankCtrl")
        cleanReportText = cleanReportText.Replace("bankctrl", "BankCtrl")
        ' Relies on "=TYPE" having already become ": TYPE".
        cleanReportText = cleanReportText.Replace(": TYPE", ": Type")
        cleanReportText = cleanReportText.Replace("gltype.sortorder", "GLTypeSort")

        ' Lowercase "code" only; the capitalised Part, CustCode and SuppCode forms were handled
        ' above.
        cleanReportText = cleanReportText.Replace("code >'.'", "").Replace("code > '.'", "")

        ' Removes only this exact sort list, with the capitalised "Part" that the earlier steps
        ' produced.
        cleanReportText = cleanReportText.Replace("group, Part, valqtyprice & ''", "")
        cleanReportText = cleanReportText.Replace("division", "Division")

        '' get rid of these useless strings in the report captions
        cleanReportText = cleanReportText.Replace("shiftno is null", "")
        ' This matches only when every earlier step has produced exactly this text, including the
        ' InStkQty casing and the ": " from "=". Any difference in spacing or in the literal
        ' values other than the cutoff dates leaves the whole clause in the caption.
        cleanReportText = System.Text.RegularExpressions.Regex.Replace(cleanReportText, "InStkQty: 0 or InStkQty is null custordqty: 0 or custordqty is null bkordqty: 0 or bkordqty is null suppordqty: 0 or suppordqty is null jcordqty: 0 or jcordqty is null suppcsgnqty: 0 or suppcsgnqty is null custcsgnqty: 0 or custcsgnqty is null lsaledate is null or lsaledate<.*? lpurdate is null or lpurdate<.*? stupdated is null or stupdated<.*? salqtyytd: 0 or salqtyytd is null salqtyly: 0 or salqtyly is null purqtyytd: 0 or purqtyytd is null purqtyly: 0 or purqtyly is null useqtyytd: 0 or useqtyytd is null useqtyly: 0 or useqtyly is null", "")

    End Function


#End Region

End Class

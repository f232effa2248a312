Namespace Passwordstate

    ''' <summary>
    ''' Reads the domain list shown at sign-in. It has no state of its own: each call opens a new
    ''' query through Common.RunQuery.
    ''' </summary>
    Public Class ActiveDirectory

        ''' <summary>The ADDomains rows with their ADDomainNetBIOS, the default domain first.</summary>
        Public Shared Function QueryADDomainsSortedDefaultDomain(ByVal DefaultDomainFirst As String) As DataTable
            Dim dt As New DataTable
            ' The table gets only this one column, so each row read adds just the NetBIOS name.
            ' When there are no domains, the table comes back empty.
            dt.Columns.Add("ADDomainNetBIOS")
            ' Sorting DefaultDomain descending puts the flagged default ahead of the rest, and the
            ' other domains follow in name order. The sign-in page test expects CORP first, then
            ' LAB.
            Common.RunQuery("SELECT ADDomainNetBIOS FROM [ADDomains] ORDER BY DefaultDomain DESC, ADDomainNetBIOS ASC", Sub(r) dt.Rows.Add(r("ADDomainNetBIOS")))
            Return dt
        End Function

    End Class

End Namespace

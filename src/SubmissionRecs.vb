''' <summary>
''' Submission statuses. SubStatString gives the text kept in a record's Status; NULL stands for
''' "any status" in the filters and is never stored.
''' </summary>
Public Module SubmissionRecs

  Public Enum SubStat
    NULL
    AWAITING_SUBMISSION
    AWAITING_RESPONSE
    SUCCESS
    [ERROR]
  End Enum

  Public Function SubStatString(Stat As SubStat) As String
    Return Stat.ToString()
  End Function

End Module

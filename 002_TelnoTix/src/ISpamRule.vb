''' <summary>One rule of a <see cref="SpamFilter"/>: a verdict on a message.</summary>
Public Interface ISpamRule

    ''' <summary>The rule's name, shown beside its reasons.</summary>
    ReadOnly Property Name As String

    Function Evaluate(Summary As MailSummary) As SpamRuleResult

End Interface

''' <summary>A rule that learns from the user marking a message as spam or not spam.</summary>
Public Interface ILearningRule

    Sub Learn(Summary As MailSummary, IsSpam As Boolean)

End Interface

''' <summary>The kinds of spam mark: a sender's address, a domain, or a word in the subject.</summary>
Public Enum SpamMark
    Address
    Domain
    Subject
End Enum

''' <summary>
''' One rule's verdict about one message. The filter adds up the
''' <see cref="Score"/>s of all rules; positive scores speak for spam,
''' negative ones against it.
''' </summary>
Public Class SpamRuleResult

    ''' <summary>
    ''' Must not be modified: this one instance is returned for every neutral verdict.
    ''' </summary>
    Public Shared ReadOnly Neutral As New SpamRuleResult()

    Public Property Score As Double = 0
    Public Property Reason As String = ""

    ''' <summary>
    ''' When set, no further rules are evaluated for the message.
    ''' </summary>
    Public Property Decisive As Boolean = False

    Public Shared Function Spam(Points As Double, Why As String) As SpamRuleResult
        Return New SpamRuleResult() With {.Score = Points, .Reason = Why}
    End Function

    Public Shared Function Ham(Points As Double, Why As String) As SpamRuleResult
        ' Points is given as a positive number. Ham(3, ...) scores -3.
        Return New SpamRuleResult() With {.Score = -Points, .Reason = Why}
    End Function

    Public Shared Function DecisiveHam(Why As String) As SpamRuleResult
        ' A total of 1000 outweighs ordinary rule scores. Scores from earlier rules are still
        ' added to it.
        Return New SpamRuleResult() With {.Score = -1000, .Reason = Why, .Decisive = True}
    End Function

    Public Shared Function DecisiveSpam(Why As String) As SpamRuleResult
        Return New SpamRuleResult() With {.Score = 1000, .Reason = Why, .Decisive = True}
    End Function

End Class

''' <summary>
''' <para>Rule-based spam filter. Each rule returns a
''' <see cref="SpamRuleResult"/> for a message and the scores are added
''' up. A total at or above <see cref="Threshold"/> files the message as
''' spam, a negative total files it in the inbox, anything in between
''' leaves it unknown.</para>
'''
''' <para>Rules that implement <see cref="ILearningRule"/> are told when
''' the user marks a message as spam or not spam.</para>
''' </summary>
Public Class SpamFilter

    ' The rules, evaluated in the order they were added.
    Private ReadOnly Rules As New List(Of ISpamRule)

    ''' <summary>
    ''' A total of 5 or more is spam. One marked subject word (5 points) reaches it alone.
    ''' </summary>
    Public Property Threshold As Double = 5

    Public Sub AddRule(Rule As ISpamRule)
        Rules.Add(Rule)
    End Sub

    Public ReadOnly Property RuleList As IEnumerable(Of ISpamRule)
        Get
            Return Rules
        End Get
    End Property

    Public Sub Classify(Summary As MailSummary)
        Dim Total As Double = 0
        Dim Because As New List(Of String)

        For Each Rule In Rules
            Dim Result = Rule.Evaluate(Summary)
            ' A rule that returns Nothing counts like a neutral result.
            If Result Is Nothing Then Continue For

            Total += Result.Score
            If Not String.IsNullOrEmpty(Result.Reason) Then
                Because.Add($"{Rule.Name}: {Result.Reason}")
            End If

            ' Later rules are not run, but earlier scores stay in the total. For example, -3
            ' followed by DecisiveSpam gives 997, which is spam.
            If Result.Decisive Then
                Summary.SpamScore = Total
                Summary.ScoreReason = String.Join(" | ", Because)
                Summary.Basket = Landed(Total)
                Return
            End If
        Next

        Summary.SpamScore = Total
        Summary.ScoreReason = String.Join(" | ", Because)
        Summary.Basket = Landed(Total)
    End Sub

    ' Below zero = inbox, at or above the threshold = spam, in between =
    ' unknown.
    Private Function Landed(Total As Double) As MailBasket
        ' A total of exactly 0 is Unknown. The negative check comes first, so it wins even if
        ' Threshold is set to 0 or below.
        If Total < 0 Then Return MailBasket.Inbox
        If Total >= Threshold Then Return MailBasket.Spam
        Return MailBasket.Unknown
    End Function

    ''' <summary>
    ''' Passes the user's verdict on a message to every learning rule.
    ''' </summary>
    Public Sub Teach(Summary As MailSummary, IsSpam As Boolean)
        ' Learning rules are told in the order they were added.
        For Each Rule In Rules.OfType(Of ILearningRule)()
            Rule.Learn(Summary, IsSpam)
        Next
    End Sub

End Class

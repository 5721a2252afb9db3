''' <summary>
''' Scores messages by the marks the user set
''' (<see cref="SpamMarks.Accuse"/>/<see cref="SpamMarks.Pardon"/>).
''' A marked sender or domain decides spam outright; a marked subject word
''' adds <see cref="Phrase"/> points.
''' </summary>
Public Class TaughtRule
    Implements ISpamRule
    Implements ILearningRule

    ''' <summary>
    ''' This equals the filter's default Threshold, so one word hit alone files a message as
    ''' spam unless other rules subtract points.
    ''' </summary>
    Public Const Phrase As Double = 5
    Private ReadOnly Taught As SpamMarks

    Public Sub New(Marks As SpamMarks)
        Taught = Marks
    End Sub

    Public ReadOnly Property Name As String Implements ISpamRule.Name
        Get
            Return "Marked"
        End Get
    End Property

    ''' <summary>
    ''' Neutral when no mark matches; otherwise a spam verdict giving the
    ''' matched mark as reason.
    ''' </summary>
    Public Function Evaluate(Summary As MailSummary) As SpamRuleResult Implements ISpamRule.Evaluate
        Try
            ' With no marks at all, the lookup is skipped.
            If Summary Is Nothing OrElse Taught Is Nothing OrElse Taught.Empty Then Return SpamRuleResult.Neutral

            Dim Hit = Taught.Matched(Summary.FromAddress, Summary.Subject)
            If Hit Is Nothing Then Return SpamRuleResult.Neutral
            ' The decisive verdict adds 1000 and stops all later rules.
            If Hit.Kind = SpamMark.Subject Then
                ' A subject word is a weaker hint and only adds points.
                Return SpamRuleResult.Spam(Phrase, Hit.Because)
            Else
                ' A marked sender or domain decides.
                Return SpamRuleResult.DecisiveSpam(Hit.Because)
            End If

        Catch
            ' Any failure counts as neutral, so classification continues with the other rules.
            Return SpamRuleResult.Neutral
        End Try
    End Function

    ' Spam marks the sender's address; not spam removes the mark that
    ' matched the message.
    Public Sub Learn(Summary As MailSummary, IsSpam As Boolean) Implements ILearningRule.Learn
        If Summary Is Nothing OrElse Taught Is Nothing Then Return
        Try
            If IsSpam Then
                ' Only the sender address is marked. Domains and subject words are never
                ' learned here.
                Taught.Accuse(SpamMark.Address, Summary.FromAddress)
            Else
                ' This removes only the first mark that matches. Others may still flag the
                ' sender.
                Taught.Pardon(Summary.FromAddress, Summary.Subject)
            End If
        Catch
        End Try
    End Sub

End Class

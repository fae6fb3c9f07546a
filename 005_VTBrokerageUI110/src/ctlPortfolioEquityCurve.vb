''' <summary>
''' Declares an assembly-scoped class; this declaration itself contributes no members or behaviour.
''' </summary>
Friend Class ctlPortfolioEquityCurve


End Class

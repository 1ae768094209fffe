Namespace Models.License
    Public Class LicenseModule
        Public Property ModuleID As Modules
        Public Property StartDate As Date
        Public Property EndDate As Date
        Public Property InLicense As Boolean

        ''' <summary>
        ''' Gives a fixed display name for each listed module; any other ID, such as EasyO365_Email,
        ''' becomes "Module: " plus the enum member name.
        ''' </summary>
        Public ReadOnly Property Name As String
            Get
                Select Case Me.ModuleID
                    Case GarlaTor.General.Models.License.Modules.EasyList
                        Return "Easy List"
                    Case GarlaTor.General.Models.License.Modules.EasyScript
                        Return "Easy Script"
                    Case GarlaTor.General.Models.License.Modules.EasySign
                        Return "Easy SelmeRo"
                    Case GarlaTor.General.Models.License.Modules.EasyVerify
                        Return "Easy Verify"
                    Case GarlaTor.General.Models.License.Modules.EasyWordMerge
                        Return "Easy WordMerge"
                    Case GarlaTor.General.Models.License.Modules.EasyO365
                        Return "Easy Office365"
                    Case GarlaTor.General.Models.License.Modules.EasyGlobeXtender
                        Return "Easy GlobeXtender"
                    Case Else
                        Return "Module: " & Me.ModuleID.ToString
                End Select
            End Get
        End Property
        ''' <summary>
        ''' Compares dates only, and the window includes both StartDate and EndDate. Within the
        ''' window, an EndDate no more than 7 days away gives AboutToExpire: an EndDate of today+7
        ''' gives AboutToExpire, while today+8 gives Active.
        ''' </summary>
        Public ReadOnly Property Status As Status
            Get
                'Active
                If Date.Now.Date >= Me.StartDate AndAlso Date.Now.Date <= Me.EndDate Then
                    If Date.Now.Date.AddDays(7) >= EndDate Then
                        Return Status.AboutToExpire
                    End If
                    Return Status.Active
                End If
                ' Before StartDate, a start at least 7 days away gives NotYetActive. A nearer
                ' start already counts as Active, so a start at today+3 gives Active and today+7
                ' gives NotYetActive.
                If Date.Now.Date > Me.EndDate Then
                    'Expired
                    Return Status.Expired
                ElseIf Date.Now.Date < Me.StartDate Then
                    'Not Yet Active
                    If Date.Now.Date.AddDays(7) <= StartDate Then
                        Return Status.NotYetActive
                    End If
                    Return Status.Active
                End If
                Return Status.NotLicensed
            End Get
        End Property
        ''' <summary>
        ''' True for Active and AboutToExpire, which includes the final week of the term and the
        ''' week before StartDate.
        ''' </summary>
        Public ReadOnly Property IsValid As Boolean
            Get
                If Me.Status = Status.Active OrElse Me.Status = Status.AboutToExpire Then Return True
                Return False
            End Get
        End Property
    End Class
End Namespace

Imports System
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
''' <summary>
''' Base for user controls that passes every localisation call to one Localization object, which is
''' built on first use.
''' </summary>
Public Class UserControlBase
    Inherits UserControl

    Private mobjLocalization As Localization

    ''' <summary>
    ''' This is read only when the Localization object is first built, so it must be set before the
    ''' first Localize call.
    ''' </summary>
    Public Property LocalizationUseControlName As Boolean = True

#Region "Properties"
    ' The purpose of this property is to ensure that a common instance of the Localization object is shared between all UserControls on a page, 
    ' and that the underlying Database code is only executed ONCE for each request. Without this property, a database call is made for each UserControl 
    ' on the page, for each Localized item in that UserControl. By introducing this Property, a Database call is made ONCE for the first Localized item in 
    ' the first UserControl; and the result is stored in the Localization object, which is shared AMONGST all UserControls on the page. This reduces the number
    ' of Database calls on the page to ONE.
    Private ReadOnly Property Localization() As Localization
        Get
            ' The object is built once per control instance. Later calls reuse it and do not pass
            ' the page or file name again.
            If mobjLocalization Is Nothing Then

                ' The control's file name is passed as well. For example, an
                ' AppRelativeVirtualPath of "~/Controls/Banner.ascx" gives "Banner.ascx".
                If LocalizationUseControlName Then
                    mobjLocalization = New Localization(MyBase.Page, System.IO.Path.GetFileName(MyBase.AppRelativeVirtualPath))
                Else
                    mobjLocalization = New Localization(MyBase.Page)
                End If

            End If
            Return mobjLocalization
        End Get
    End Property
#End Region

#Region "Public Methods"

#Region "Localize String"
    ' Localize the String and return the result
    Public Function LocalizeGlobal(ByVal Key As String, ByVal DefaultValue As String) As String
        Return Me.Localization.LocalizeGlobal(Key, DefaultValue)
    End Function
    Public Overloads Function Localize(ByVal Key As String, ByVal DefaultValue As String) As String
        Return Me.Localization.Localize(Key, DefaultValue)
    End Function
#End Region

#Region "Localize Server Controls"
    'This Overload of the Localize Method, is used to optimize the first request to the Server; by limiting that request to retrieving only those keys that are about to be referenced.
    Public Overloads Sub Localize(ByVal Control As Repeater)
        Me.Localization.Localize(Control)
    End Sub

    Public Overloads Sub Localize(ByVal Control As GridView)
        Me.Localization.Localize(Control)
    End Sub

    Public Overloads Sub Localize(ByVal Control As HtmlGenericControl)
        Me.Localization.Localize(Control)
    End Sub

    Public Overloads Sub Localize(ByVal Control As Label)
        Me.Localization.Localize(Control)
    End Sub

    Public Overloads Sub Localize(ByVal Control As LinkButton)
        Me.Localization.Localize(Control)
    End Sub

    Public Overloads Sub Localize(ByVal Control As HyperLink)
        Me.Localization.Localize(Control)
    End Sub

    Public Overloads Sub Localize(ByVal Control As CheckBox)
        Me.Localization.Localize(Control)
    End Sub

    Public Overloads Sub Localize(ByVal Control As Literal)
        Me.Localization.Localize(Control)
    End Sub

    Public Overloads Sub Localize(ByVal Control As Literal, ByVal Key As String)
        Me.Localization.Localize(Control, Key)
    End Sub


#End Region

#End Region


End Class

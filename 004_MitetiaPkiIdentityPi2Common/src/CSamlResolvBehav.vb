' Holds the settings that steer SAML token resolution. It keeps flag sets for the kind of incoming
' token and for the output formats, plus the payload strings. The derived properties combine these
' flags. artifact is set for artifact-style inputs, legacy means artifact input with SAML as the
' only output, and isCompatbSoap is true either way when SOAP SAML is enabled. out converts the
' output flags to and from a "|"-separated list of names.
Imports Mitetia.Pki.Common.Xml
Imports Mitetia.Logging
Public Class CSamlResolvBehav
    Public Enum E_TOKTYPE_I As Integer
        ''' <summary>
        ''' artifact-based
        ''' </summary>
        ART = 1
        REPLAY = 2
        SP_DELEG = 4
        SP_DIR = 8
        SP_POST_SAML = 16
    End Enum
    Public Enum E_TOKTYPE_O As Integer
        SAML = 1
        ''' <summary>
        ''' JWT or JWT-like implementation
        ''' </summary>
        JWT = 2
        JWTV1 = 4
    End Enum
    ''' <summary>
    ''' behaviour
    ''' </summary>
    Public m_vE_TOKTYPE_I As E_TOKTYPE_I = E_TOKTYPE_I.ART
    Public m_byTokenTypeOut As E_TOKTYPE_O = E_TOKTYPE_O.SAML
    Public m_bSoapSaml As Boolean = False
    Public m_strSaml As String = ""
    Public m_vTtJwt As String = ""
    Public m_strGuid As String
    Public m_strSpPath As String = ""
    Sub New(bSoapSaml As Boolean)
        m_bSoapSaml = bSoapSaml
    End Sub
    ReadOnly Property artifact As Boolean
        Get
            ' This is a bit test, so any combination containing ART, SP_DELEG or SP_DIR counts.
            ' REPLAY or SP_POST_SAML alone do not count.
            Return (m_vE_TOKTYPE_I And (E_TOKTYPE_I.ART Or E_TOKTYPE_I.SP_DELEG Or E_TOKTYPE_I.SP_DIR)) <> 0
        End Get
    End Property
    ReadOnly Property isCompatbSoap As Boolean
        Get
            If m_bSoapSaml Then
                Return True
            ElseIf Not m_bSoapSaml Then
                Return legacy
            End If
        End Get
    End Property
    ReadOnly Property legacy As Boolean
        Get
            ' This is an equality test, not a bit test. SAML Or JWT (3) is not legacy.
            Return artifact And m_byTokenTypeOut = E_TOKTYPE_O.SAML
        End Get
    End Property
    Property [out] As String
        Get
            Dim strVal As String = ""
            ' A nonzero And result counts as True. For example, 5 (SAML Or JWTV1) yields
            ' "SAML|JWTV1".
            If m_byTokenTypeOut And E_TOKTYPE_O.SAML Then strVal = E_TOKTYPE_O.SAML.ToString
            If m_byTokenTypeOut And E_TOKTYPE_O.JWT Then
                If strVal <> "" Then strVal &= "|"
                strVal &= E_TOKTYPE_O.JWT.ToString
            End If
            If m_byTokenTypeOut And E_TOKTYPE_O.JWTV1 Then
                If strVal <> "" Then strVal &= "|"
                strVal &= E_TOKTYPE_O.JWTV1.ToString
            End If
            Return strVal
        End Get
        Set(value As String)
            ' The flags are reset first, so the string replaces the previous setting instead of
            ' adding to it. For example, "SAML|JWTV1" gives 1 Or 4 = 5. An unknown name or an
            ' empty string makes Enum.Parse throw.
            m_byTokenTypeOut = 0
            Dim v As String() = value.Split("|")
            Dim strVal As String
            For Each strVal In v
                m_byTokenTypeOut = m_byTokenTypeOut Or [Enum].Parse(GetType(E_TOKTYPE_O), strVal)
            Next
        End Set
    End Property
End Class

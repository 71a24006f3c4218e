Imports System.Web
Imports System
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Numerics
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates

Imports Microsoft.ApplicationInsights
Imports Microsoft.ApplicationInsights.Channel
Imports Microsoft.ApplicationInsights.DataContracts
Imports Microsoft.ApplicationInsights.Extensibility

''' <summary>
''' Application Insights initializer that stamps each telemetry item passing through its
''' configuration with the role name given to the constructor.
''' </summary>
Public Class CTelemetryInitializer
  Implements ITelemetryInitializer

  Friend m_strRoleName As String

  Public Sub New(strRoleName As String)
    Me.m_strRoleName = strRoleName
  End Sub

  ''' <summary>
  ''' bfLoggingAiTrace registers this initializer once on TelemetryConfiguration.Active, so it runs
  ''' for each item sent under that configuration.
  ''' </summary>
  Public Sub Initialize(vITelemetry As ITelemetry) Implements ITelemetryInitializer.Initialize
    vITelemetry.Context.Cloud.RoleName = m_strRoleName
  End Sub

End Class

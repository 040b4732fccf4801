' Plain serializable holder for one sensor's descriptive strings plus its Sensorstate and
' SensorConfig objects; every field is public and starts as Nothing.
Imports System.Security.Cryptography
Imports System.Web
Imports System.Xml
Imports HomeSeerAPI
Imports Newtonsoft.Json
Imports Scheduler

<Serializable()>
Friend Class BaseSensor
		Public state As Sensorstate = Nothing
		Public config As SensorConfig = Nothing
		Public name As String = Nothing
		Public type As String = Nothing
		Public modelid As String = Nothing
		Public productid As String = Nothing
		Public manufacturername As String = Nothing
		Public swversion As String = Nothing
		Public uniqueid As String = Nothing
	End Class

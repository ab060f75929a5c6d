''' <summary>
''' Holds one vital-signs record for a patient and an admission. The constructor copies each of its
''' fifteen arguments into the public field of the same name, and nothing is computed or checked.
''' Every measure is a whole number except Temperatura. The record time is kept as a string, so its
''' format is whatever the caller passes.
''' </summary>
Public Class SinaisVitais

    Public Paciente As Long
    Public Internamento As Long

    Public dataHoraRegistro As String
    Public Temperatura As Double
    Public PulsoRadial As Long
    Public TensaoArterialSistolica As Long
    Public TensaoArterialDiastolica As Long
    ''' <summary>
    ''' PressaoArterialMedia is passed in like the other values; it is not derived from the systolic
    ''' and diastolic readings.
    ''' </summary>
    Public PressaoArterialMedia As Long
    Public FrequenciaRespiratoria As Long
    Public PressaoVenosaCentral As Long
    Public PressaoCapilarPulmonar As Long
    Public DebitoCardiaco As Long
    Public Glicosuria As Long
    Public GlicemiaDigital As Long
    Public PressaoIntraCraniana As Long

    
    ''' <summary>
    ''' Arguments follow the order of the field list. Since most of them are Long, swapping two of
    ''' them still compiles, so check the order at call sites.
    ''' </summary>
    Public Sub New(ByVal paciente As Long, _
                    ByVal internamento As Long, _
                    ByVal datahoraRegistro As String, _
                    ByVal temperatura As Double, _
                    ByVal pulsoRadial As Long, _
                    ByVal tensaoArterialSistolica As Long, _
                    ByVal tensaoArterialDiastolica As Long, _
                    ByVal pressaoArterialMedia As Long, _
                    ByVal frequenciaRespiratoria As Long, _
                    ByVal pressaoVenosaCentral As Long, _
                    ByVal pressaoCapilarPulmonar As Long, _
                    ByVal debitoCardiaco As Long, _
                    ByVal glicosuria As Long, _
                    ByVal glicemiaDigital As Long, _
                    ByVal pressaoIntraCraniana As Long)


        Me.Paciente = paciente
        Me.Internamento = internamento
        Me.dataHoraRegistro = datahoraRegistro
        Me.Temperatura = temperatura
        Me.PulsoRadial = pulsoRadial
        Me.TensaoArterialSistolica = tensaoArterialSistolica
        Me.TensaoArterialDiastolica = tensaoArterialDiastolica
        Me.PressaoArterialMedia = pressaoArterialMedia
        Me.FrequenciaRespiratoria = frequenciaRespiratoria
        Me.PressaoVenosaCentral = pressaoVenosaCentral
        Me.PressaoCapilarPulmonar = pressaoCapilarPulmonar
        Me.DebitoCardiaco = debitoCardiaco
        Me.Glicosuria = glicosuria
        Me.GlicemiaDigital = glicemiaDigital
        Me.PressaoIntraCraniana = pressaoIntraCraniana
    End Sub

End Class

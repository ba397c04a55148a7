Public Module ModConstantes

    'Comandos de la trama (byte 5)
    Public Enum COMANDO
        LECTURA = 0
        ESCRITURA = 1
        REINICIO = 2
        MODO_PC = 3
    End Enum

    'Zona de memoria que se lee (byte 6)
    Public Enum SUBCOMANDO_LECTURA
        CONFIGURACION = 0
        LOG = 1
    End Enum

    Public Enum MODO_USUARIO
        USUARIO
        MSM
    End Enum

End Module

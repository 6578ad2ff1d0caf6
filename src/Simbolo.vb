''' <summary>
''' Members have no explicit values, so each gets an Integer one more than the member before it,
''' starting at 0 for Telefono; reordering or inserting members changes every later number.
''' </summary>
Public Enum Simbolo
    Telefono
    Pantalla
    Camara
    Video
    Reporte
    Actualizar
    Detener
    Registro
    Encendido
    Completa
    Reducir
    Minimizar
    Cerrar
    Mas
    VolumenSubir
    VolumenBajar
    Enviar
    Traer
    Atras
    Inicio
    Recientes
    Carpeta
    Subir
    Copiar
    Cortar
    Pegar
    Lapiz
    Informacion
    Basura
    Bandeja
    Persona
    Llamada
    Correo
    Web
    Componente
    Ajustes
    Pregunta
    Enchufe
    Wifi
    Alerta
    Correcto
    Arriba
    Derecha
    Imagen
    Archivo
    Documento
    CarpetaMas
    Usb
    Cuadro
    Restaurar
    Paquete
    Flecha
    Abajo
    Octagono
    Escudo
    CarpetaRedonda
    Hoja
    Lista
    AtrasSolido
    Mano
    Ubicacion
    Ojo
    Edificio
    ''' <summary>
    ''' As the last of 64 members, Disco holds 63, the highest value here.
    ''' </summary>
    Disco
End Enum

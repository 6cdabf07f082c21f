Partial Public Class form1
    Inherits Form

#Region "multilingue"
    ''' <summary>
    ''' Returns the table of user messages in six languages. It is built on the first call and kept
    ''' in tableMessages. Every later call returns that same dictionary object, so a change a caller
    ''' makes to it is seen by every other caller.
    ''' </summary>
    Private Function TableMessagesTraduits() As Dictionary(Of String, String())
        ' Once built, the table is never rebuilt. An entry added below only shows up the first
        ' time the table is built in a run.
        If tableMessages IsNot Nothing Then Return tableMessages

        ' The field is assigned before any entry is added. If one of the Ajoute calls below
        ' throws, the field keeps a partly filled dictionary, and every later call returns that
        ' dictionary as it stands instead of building it again.
        tableMessages = New Dictionary(Of String, String())

        ' Each Ajoute call passes one message in six languages, always in the order French,
        ' English, Spanish, Italian, Dutch, Catalan. A new message must give all six in that same
        ' order.
        Ajoute("Veuillez choisir un port. Si le QUAVIDOR II n'est pas raccordé au PC, Veuillez quitter le programme, connecter le QUAVIDOR II au pc via le l'adaptateur usb serie, et redemarrer le programme.",
               "Please choose a port. If the QUAVIDOR II is not connected to the PC, quit the program, connect the QUAVIDOR II to the PC with the USB serial adapter and restart the program.",
               "Elija un puerto. Si el QUAVIDOR II no está conectado al PC, salga del programa, conecte el QUAVIDOR II al PC con el adaptador USB serie y vuelva a iniciar el programa.",
               "Scegliere una porta. Se il QUAVIDOR II non è collegato al PC, uscire dal programma, collegare il QUAVIDOR II al PC con l'adattatore USB seriale e riavviare il programma.",
               "Kies een poort. Als de QUAVIDOR II niet op de pc is aangesloten, sluit dan het programma, sluit de QUAVIDOR II aan op de pc met de USB-seriële adapter en start het programma opnieuw.",
               "Trieu un port. Si el QUAVIDOR II no està connectat al PC, sortiu del programa, connecteu el QUAVIDOR II al PC amb l'adaptador USB sèrie i torneu a iniciar el programa.")

        ' The short "echec." entry further down is a separate string, even though this longer text
        ' starts with the same word.
        Ajoute("echec. choisissez le port adapté à l'adaptateur usb et connectez le QUAVIDOR II au PC",
               "Failed. Choose the port of the USB adapter and connect the QUAVIDOR II to the PC",
               "Error. Elija el puerto del adaptador USB y conecte el QUAVIDOR II al PC",
               "Errore. Scegliere la porta dell'adattatore USB e collegare il QUAVIDOR II al PC",
               "Mislukt. Kies de poort van de USB-adapter en sluit de QUAVIDOR II aan op de pc",
               "Error. Trieu el port de l'adaptador USB i connecteu el QUAVIDOR II al PC")

        ' No placeholder, so each of the six texts is complete as written. Its wording is close to
        ' the port-choice prompt at the top, but it is a separate entry with its own French string
        ' and its own five translations.
        Ajoute("Aucun port COM sélectionné.",
               "No COM port selected.",
               "Ningún puerto COM seleccionado.",
               "Nessuna porta COM selezionata.",
               "Geen COM-poort geselecteerd.",
               "Cap port COM seleccionat.")

        ' A placeholder such as {0} must appear in every translation with the same number as in
        ' the French text, because the same arguments fill whichever language is shown. Here {0}
        ' is the port.
        Ajoute("Impossible de sélectionner le port {0}",
               "Cannot select port {0}",
               "No se puede seleccionar el puerto {0}",
               "Impossibile selezionare la porta {0}",
               "Kan poort {0} niet selecteren",
               "No es pot seleccionar el port {0}")

        ' A short label with no placeholder. French and Catalan read the same here, Port COM, but
        ' each still fills its own slot, because every language keeps a fixed position among the
        ' six arguments.
        Ajoute("Port COM", "COM port", "Puerto COM", "Porta COM", "COM-poort", "Port COM")
        ' The exact French text is echec. in lower case with a final period. The longer echec.
        ' message near the top only starts the same way, so both French strings must stay exactly
        ' as written to remain distinct entries.
        Ajoute("echec.", "Failed.", "Error.", "Errore.", "Mislukt.", "Error.")

        ' {0} carries the unexpected answer itself.
        Ajoute("Réponse inattendue de l’DRATETIA : {0}",
               "Unexpected answer from the DRATETIA: {0}",
               "Respuesta inesperada del DRATETIA: {0}",
               "Risposta inattesa dall'DRATETIA: {0}",
               "Onverwacht antwoord van de DRATETIA: {0}",
               "Resposta inesperada de l'DRATETIA: {0}")

        ' A plain timeout text with no placeholder. The two-line timeout message just after adds
        ' advice on the port, the adapter and the connection, while this one only names the
        ' failure.
        Ajoute("Timeout de communication avec l’DRATETIA",
               "Communication timeout with the DRATETIA",
               "Tiempo de espera agotado con el DRATETIA",
               "Timeout di comunicazione con l'DRATETIA",
               "Time-out bij communicatie met de DRATETIA",
               "Temps d'espera esgotat amb l'DRATETIA")

        ' vbCrLf splits the message into two lines, and each translation breaks at the same place.
        Ajoute("Échec : timeout de communication." & vbCrLf & "Vérifiez le port série, l’adaptateur USB et la connexion de l’DRATETIA.",
               "Failed: communication timeout." & vbCrLf & "Check the serial port, the USB adapter and the DRATETIA connection.",
               "Error: tiempo de espera agotado." & vbCrLf & "Compruebe el puerto serie, el adaptador USB y la conexión del DRATETIA.",
               "Errore: timeout di comunicazione." & vbCrLf & "Controllare la porta seriale, l'adattatore USB e il collegamento dell'DRATETIA.",
               "Mislukt: time-out bij communicatie." & vbCrLf & "Controleer de seriële poort, de USB-adapter en de aansluiting van de DRATETIA.",
               "Error: temps d'espera esgotat." & vbCrLf & "Comproveu el port sèrie, l'adaptador USB i la connexió de l'DRATETIA.")

        ' A short heading-like text with no placeholder. The error texts just after it carry the
        ' cause in {0}.
        Ajoute("Erreur transmission", "Transmission error", "Error de transmisión", "Errore di trasmissione", "Transmissiefout", "Error de transmissió")

        ' {0} takes the cause of the sending failure. In French there is a space before the colon,
        ' as French typography uses, while the other languages put the colon right after the word.
        ' That space is part of the French string.
        Ajoute("Erreur d’envoi : {0}",
               "Sending error: {0}",
               "Error de envío: {0}",
               "Errore di invio: {0}",
               "Fout bij verzenden: {0}",
               "Error d'enviament: {0}")

        ' The most general error text: {0} takes whatever cause is passed. Spanish and Catalan use
        ' the same wording as English, Error: {0}, yet each still sits in its own position among
        ' the six.
        Ajoute("Erreur : {0}", "Error: {0}", "Error: {0}", "Errore: {0}", "Fout: {0}", "Error: {0}")

        ' A plain completion text for a transmission, with no placeholder. The more specific
        ' combined-file completion text further down is a separate entry with its own French
        ' string.
        Ajoute("Transmission effectuée", "Transmission completed", "Transmisión realizada",
               "Trasmissione effettuata", "Overdracht voltooid", "Transmissió feta")

        ' A progress text with a trailing ellipsis in all six languages. It marks a step that is
        ' still under way, not an outcome.
        Ajoute("Passage en mode coordonnées GPS...",
               "Switching to GPS coordinates mode...",
               "Cambiando al modo coordenadas GPS...",
               "Passaggio alla modalità coordinate GPS...",
               "Overschakelen naar GPS-coördinaten...",
               "Canviant al mode coordenades GPS...")

        ' This entry names the combined-file send and its destination, the DRATETIA. The next
        ' entry is the shorter form without the destination. The two have different French strings
        ' and exist side by side.
        Ajoute("Envoi fichier combiné vers DRATETIA",
               "Sending combined file to DRATETIA",
               "Envío del archivo combinado al DRATETIA",
               "Invio del file combinato all'DRATETIA",
               "Gecombineerd bestand naar DRATETIA verzenden",
               "Enviament de l'arxiu combinat a l'DRATETIA")

        ' The shorter form of the previous text, without the destination. It is worded as an
        ' action, Send combined file, rather than as a status line.
        Ajoute("Envoi fichier combiné",
               "Send combined file",
               "Envío del archivo combinado",
               "Invio file combinato",
               "Gecombineerd bestand verzenden",
               "Enviament de l'arxiu combinat")

        ' {0} appears twice in each language. Both places take the same single value, the point
        ' limit per ZR.
        Ajoute("Une ou plusieurs ZR contiennent plus de {0} points." & vbCrLf & "Seuls les {0} premiers points de chaque ZR seront envoyés à l'DRATETIA.",
               "One or more ZRs contain more than {0} points." & vbCrLf & "Only the first {0} points of each ZR will be sent to the DRATETIA.",
               "Una o varias ZR contienen más de {0} puntos." & vbCrLf & "Solo se enviarán al DRATETIA los {0} primeros puntos de cada ZR.",
               "Una o più ZR contengono più di {0} punti." & vbCrLf & "Solo i primi {0} punti di ogni ZR saranno inviati all'DRATETIA.",
               "Een of meer ZR's bevatten meer dan {0} punten." & vbCrLf & "Alleen de eerste {0} punten van elke ZR worden naar de DRATETIA verzonden.",
               "Una o diverses ZR contenen més de {0} punts." & vbCrLf & "Només s'enviaran a l'DRATETIA els {0} primers punts de cada ZR.")

        ' The request text that opens the combined-file send texts. After it come the distances
        ' step, per-ZR progress and completion, the coordinate texts, the acknowledgement failures
        ' and the finishing texts. All of them carry the ZR in {0} where they name one.
        Ajoute("Demande de réception des données à l’DRATETIA...",
               "Asking the DRATETIA to receive the data...",
               "Solicitando al DRATETIA la recepción de los datos...",
               "Richiesta all'DRATETIA di ricevere i dati...",
               "DRATETIA vragen de gegevens te ontvangen...",
               "Demanant a l'DRATETIA que rebi les dades...")

        ' A step text with no ZR number. The per-ZR progress and completion texts just after it
        ' carry the numbers in their placeholders.
        Ajoute("Envoi des distances GPS...",
               "Sending GPS distances...",
               "Enviando las distancias GPS...",
               "Invio delle distanze GPS...",
               "GPS-afstanden verzenden...",
               "Enviant les distàncies GPS...")

        ' {0} is the ZR number, {1} the current point and {2} the point total, in every language.
        Ajoute("Envoi distances - ZR {0} - point {1} / {2}",
               "Sending distances - ZR {0} - point {1} / {2}",
               "Envío de distancias - ZR {0} - punto {1} / {2}",
               "Invio distanze - ZR {0} - punto {1} / {2}",
               "Afstanden verzenden - ZR {0} - punt {1} / {2}",
               "Enviament de distàncies - ZR {0} - punt {1} / {2}")

        ' {0} is the ZR whose distances were sent. Word order differs between languages, and
        ' English puts ZR {0} first, but each text keeps exactly one {0}.
        Ajoute("Distances ZR {0} envoyées", "ZR {0} distances sent", "Distancias de la ZR {0} enviadas",
               "Distanze ZR {0} inviate", "Afstanden ZR {0} verzonden", "Distàncies de la ZR {0} enviades")

        ' Same three placeholders as the distance progress text: ZR, current point, total.
        Ajoute("Envoi coordonnées - ZR {0} - point {1} / {2}",
               "Sending coordinates - ZR {0} - point {1} / {2}",
               "Envío de coordenadas - ZR {0} - punto {1} / {2}",
               "Invio coordinate - ZR {0} - punto {1} / {2}",
               "Coördinaten verzenden - ZR {0} - punt {1} / {2}",
               "Enviament de coordenades - ZR {0} - punt {1} / {2}")

        ' The coordinate counterpart of the distances-sent text, with one placeholder, the ZR
        ' number, in every language.
        Ajoute("Coordonnées ZR {0} envoyées", "ZR {0} coordinates sent", "Coordenadas de la ZR {0} enviadas",
               "Coordinate ZR {0} inviate", "Coördinaten ZR {0} verzonden", "Coordenades de la ZR {0} enviades")

        ' {0} is the ZR and {1} the point whose acknowledgement failed. The latitude and longitude
        ' messages below use the same pair.
        Ajoute("Échec accusé réception distance." & vbCrLf & "ZR {0}, point {1}",
               "Distance acknowledgement failed." & vbCrLf & "ZR {0}, point {1}",
               "Fallo en el acuse de recibo de la distancia." & vbCrLf & "ZR {0}, punto {1}",
               "Conferma di ricezione della distanza non riuscita." & vbCrLf & "ZR {0}, punto {1}",
               "Ontvangstbevestiging van afstand mislukt." & vbCrLf & "ZR {0}, punt {1}",
               "Error en l'acusament de recepció de la distància." & vbCrLf & "ZR {0}, punt {1}")

        ' Same two lines as the distance acknowledgement text. Only the word for latitude changes
        ' on the first line, so the second line, ZR {0}, point {1}, is identical in every
        ' language.
        Ajoute("Échec accusé réception latitude." & vbCrLf & "ZR {0}, point {1}",
               "Latitude acknowledgement failed." & vbCrLf & "ZR {0}, point {1}",
               "Fallo en el acuse de recibo de la latitud." & vbCrLf & "ZR {0}, punto {1}",
               "Conferma di ricezione della latitudine non riuscita." & vbCrLf & "ZR {0}, punto {1}",
               "Ontvangstbevestiging van breedtegraad mislukt." & vbCrLf & "ZR {0}, punt {1}",
               "Error en l'acusament de recepció de la latitud." & vbCrLf & "ZR {0}, punt {1}")

        ' The longitude form of the same message. The three acknowledgement texts differ only in
        ' the quantity named on their first line, and they share the ZR and point placeholders.
        Ajoute("Échec accusé réception longitude." & vbCrLf & "ZR {0}, point {1}",
               "Longitude acknowledgement failed." & vbCrLf & "ZR {0}, point {1}",
               "Fallo en el acuse de recibo de la longitud." & vbCrLf & "ZR {0}, punto {1}",
               "Conferma di ricezione della longitudine non riuscita." & vbCrLf & "ZR {0}, punto {1}",
               "Ontvangstbevestiging van lengtegraad mislukt." & vbCrLf & "ZR {0}, punt {1}",
               "Error en l'acusament de recepció de la longitud." & vbCrLf & "ZR {0}, punt {1}")

        ' The ellipsis marks a finishing step still under way. The finished text that follows is
        ' the completed form of the same combined-file send.
        Ajoute("Finalisation de la transmission...",
               "Finishing the transmission...",
               "Finalizando la transmisión...",
               "Completamento della trasmissione...",
               "Overdracht afronden...",
               "Finalitzant la transmissió...")

        ' The outcome text for the whole combined-file send, with no placeholder. It names no ZR
        ' because it covers every ZR sent.
        Ajoute("Transmission fichier combiné terminée",
               "Combined file transmission finished",
               "Transmisión del archivo combinado terminada",
               "Trasmissione del file combinato terminata",
               "Overdracht van gecombineerd bestand voltooid",
               "Transmissió de l'arxiu combinat acabada")

        ' As in the combined-file warning, {0} is used twice and holds the per-ZR point limit.
        ' vbCrLf breaks the text into three lines at the same places in every language.
        Ajoute("Cette ZR contient plus de {0} points." & vbCrLf & "Les points supplémentaires sont affichés dans le tableau et sur la carte." & vbCrLf & "Seuls les {0} premiers points seront envoyés à l'DRATETIA.",
               "This ZR contains more than {0} points." & vbCrLf & "The extra points are shown in the table and on the map." & vbCrLf & "Only the first {0} points will be sent to the DRATETIA.",
               "Esta ZR contiene más de {0} puntos." & vbCrLf & "Los puntos adicionales se muestran en la tabla y en el mapa." & vbCrLf & "Solo se enviarán al DRATETIA los {0} primeros puntos.",
               "Questa ZR contiene più di {0} punti." & vbCrLf & "I punti in più sono mostrati nella tabella e sulla mappa." & vbCrLf & "Solo i primi {0} punti saranno inviati all'DRATETIA.",
               "Deze ZR bevat meer dan {0} punten." & vbCrLf & "De extra punten worden in de tabel en op de kaart getoond." & vbCrLf & "Alleen de eerste {0} punten worden naar de DRATETIA verzonden.",
               "Aquesta ZR conté més de {0} punts." & vbCrLf & "Els punts addicionals es mostren a la taula i al mapa." & vbCrLf & "Només s'enviaran a l'DRATETIA els {0} primers punts.")

        ' {0} again appears twice and holds one value, the number of points loaded for display.
        Ajoute("Cette ZR contient plus de {0} points." & vbCrLf & "Seuls les {0} premiers points sont chargés pour l'affichage.",
               "This ZR contains more than {0} points." & vbCrLf & "Only the first {0} points are loaded for display.",
               "Esta ZR contiene más de {0} puntos." & vbCrLf & "Solo se cargan los {0} primeros puntos para mostrarlos.",
               "Questa ZR contiene più di {0} punti." & vbCrLf & "Solo i primi {0} punti vengono caricati per la visualizzazione.",
               "Deze ZR bevat meer dan {0} punten." & vbCrLf & "Alleen de eerste {0} punten worden geladen voor weergave.",
               "Aquesta ZR conté més de {0} punts." & vbCrLf & "Només es carreguen els {0} primers punts per mostrar-los.")

        ' {0} is the maximum number of points the DRATETIA accepts, as the bracketed text says.
        ' Unlike the 70-average limit in the next entry, this limit is passed in, so a change to
        ' it needs no edit to the six texts.
        Ajoute("Attention vous avez plus de {0} points (maximum accepte par l'DRATETIA), reduisez leur nombre!",
               "Warning: you have more than {0} points (maximum accepted by the DRATETIA), reduce their number!",
               "Atención: tiene más de {0} puntos (máximo aceptado por el DRATETIA), ¡reduzca su número!",
               "Attenzione: ci sono più di {0} punti (massimo accettato dall'DRATETIA), ridurne il numero!",
               "Let op: u hebt meer dan {0} punten (maximum dat de DRATETIA aanvaardt), verminder het aantal!",
               "Atenció: teniu més de {0} punts (màxim acceptat per l'DRATETIA), reduïu-ne el nombre!")

        ' The limit of 70 is written into the text in all six languages and is not passed as a
        ' placeholder. A change to that limit means editing every language here and in the other
        ' texts that quote 70.
        Ajoute("Attention vous avez atteint la limite de 70 moyennes recharger le fichier avec moins de moyennes",
               "Warning: you have reached the limit of 70 averages, reload the file with fewer averages",
               "Atención: ha alcanzado el límite de 70 medias, vuelva a cargar el archivo con menos medias",
               "Attenzione: è stato raggiunto il limite di 70 medie, ricaricare il file con meno medie",
               "Let op: u hebt de limiet van 70 gemiddelden bereikt, laad het bestand opnieuw met minder gemiddelden",
               "Atenció: heu arribat al límit de 70 mitjanes, torneu a carregar l'arxiu amb menys mitjanes")

        ' No placeholder. The message speaks of the minimum distance without giving its value, so
        ' the threshold the caller uses never has to match anything written here.
        Ajoute("Aucun point valide trouvé après la distance minimale.",
               "No valid point found after the minimum distance.",
               "No se ha encontrado ningún punto válido después de la distancia mínima.",
               "Nessun punto valido trovato dopo la distanza minima.",
               "Geen geldig punt gevonden na de minimale afstand.",
               "No s'ha trobat cap punt vàlid després de la distància mínima.")

        ' {0} is the number of useful points read from the CST file and {1} the number of points
        ' they were spread over. Every language keeps {0} before {1}.
        Ajoute("Le fichier CST contenait {0} points utiles. Ils ont été répartis sur {1} points (tous les points repères D sont gardés).",
               "The CST file contained {0} useful points. They have been spread over {1} points (all D landmark points are kept).",
               "El archivo CST contenía {0} puntos útiles. Se han repartido en {1} puntos (se conservan todos los puntos de referencia D).",
               "Il file CST conteneva {0} punti utili. Sono stati distribuiti su {1} punti (tutti i punti di riferimento D sono conservati).",
               "Het CST-bestand bevatte {0} bruikbare punten. Ze zijn verdeeld over {1} punten (alle D-referentiepunten zijn behouden).",
               "L'arxiu CST contenia {0} punts útils. S'han repartit en {1} punts (es conserven tots els punts de referència D).")

        ' The read-side counterpart of the combined-file send title. The texts after it name the
        ' steps of a read in the same way as the send texts: the request, point counts per ZR,
        ' coordinates, distances, the display update and the finish.
        Ajoute("Lecture fichier combiné depuis DRATETIA",
               "Reading combined file from DRATETIA",
               "Lectura del archivo combinado desde el DRATETIA",
               "Lettura del file combinato dall'DRATETIA",
               "Gecombineerd bestand uit DRATETIA lezen",
               "Lectura de l'arxiu combinat des de l'DRATETIA")

        ' The request text for a read. Compare the receive request on the send side, which asks
        ' the DRATETIA to receive data rather than to give its data. French uses the curly
        ' apostrophe ’ in l’DRATETIA.
        Ajoute("Demande de lecture des données à l’DRATETIA...",
               "Asking the DRATETIA for its data...",
               "Solicitando los datos al DRATETIA...",
               "Richiesta dei dati all'DRATETIA...",
               "Gegevens opvragen bij de DRATETIA...",
               "Demanant les dades a l'DRATETIA...")

        ' A step text with no number. The per-ZR index text just after it gives the ZR in {0} and
        ' its point count in {1}.
        Ajoute("Lecture du nombre de points par ZR...",
               "Reading the number of points per ZR...",
               "Leyendo el número de puntos por ZR...",
               "Lettura del numero di punti per ZR...",
               "Aantal punten per ZR lezen...",
               "Llegint el nombre de punts per ZR...")

        ' {0} is the ZR and {1} its point count. The "(s)" form covers both one and several
        ' points, so no singular/plural choice is needed.
        Ajoute("Lecture index ZR {0} - {1} point(s)",
               "Reading index ZR {0} - {1} point(s)",
               "Lectura del índice ZR {0} - {1} punto(s)",
               "Lettura indice ZR {0} - {1} punto/i",
               "Index ZR {0} lezen - {1} punt(en)",
               "Lectura de l'índex ZR {0} - {1} punt(s)")

        ' The step text for the coordinate part of a read. The invalid-count, empty-ZR, progress
        ' and completion texts that follow all carry the ZR in {0}.
        Ajoute("Lecture des coordonnées GPS...",
               "Reading GPS coordinates...",
               "Leyendo las coordenadas GPS...",
               "Lettura delle coordinate GPS...",
               "GPS-coördinaten lezen...",
               "Llegint les coordenades GPS...")

        ' {1} is the invalid point count, shown as it is.
        Ajoute("ZR {0} : nombre de points invalide ({1}).",
               "ZR {0}: invalid number of points ({1}).",
               "ZR {0}: número de puntos no válido ({1}).",
               "ZR {0}: numero di punti non valido ({1}).",
               "ZR {0}: ongeldig aantal punten ({1}).",
               "ZR {0}: nombre de punts no vàlid ({1}).")

        ' {0} is the ZR that has no points. Reading moves on from it with no per-point progress.
        Ajoute("Lecture coordonnées - ZR {0} vide", "Reading coordinates - ZR {0} empty",
               "Lectura de coordenadas - ZR {0} vacía", "Lettura coordinate - ZR {0} vuota",
               "Coördinaten lezen - ZR {0} leeg", "Lectura de coordenades - ZR {0} buida")

        ' Three placeholders in the order ZR, current point, total. That is the same order as the
        ' send-side progress texts, so one argument order serves every progress text of this
        ' shape.
        Ajoute("Lecture coordonnées - ZR {0} - point {1} / {2}",
               "Reading coordinates - ZR {0} - point {1} / {2}",
               "Lectura de coordenadas - ZR {0} - punto {1} / {2}",
               "Lettura coordinate - ZR {0} - punto {1} / {2}",
               "Coördinaten lezen - ZR {0} - punt {1} / {2}",
               "Lectura de coordenades - ZR {0} - punt {1} / {2}")

        ' The completion text for one ZR's coordinates. {0} is the ZR number, and word order
        ' varies by language around it.
        Ajoute("Coordonnées ZR {0} lues", "ZR {0} coordinates read", "Coordenadas de la ZR {0} leídas",
               "Coordinate ZR {0} lette", "Coördinaten ZR {0} gelezen", "Coordenades de la ZR {0} llegides")

        ' A step text that also names point types, which the coordinate read text does not. It has
        ' no placeholder.
        Ajoute("Lecture des distances GPS et types de points...",
               "Reading GPS distances and point types...",
               "Leyendo las distancias GPS y los tipos de puntos...",
               "Lettura delle distanze GPS e dei tipi di punti...",
               "GPS-afstanden en puntsoorten lezen...",
               "Llegint les distàncies GPS i els tipus de punts...")

        ' {1} is the invalid distance count, shown as it is.
        Ajoute("ZR {0} : nombre de distances invalide ({1}).",
               "ZR {0}: invalid number of distances ({1}).",
               "ZR {0}: número de distancias no válido ({1}).",
               "ZR {0}: numero di distanze non valido ({1}).",
               "ZR {0}: ongeldig aantal afstanden ({1}).",
               "ZR {0}: nombre de distàncies no vàlid ({1}).")

        ' The distance counterpart of the empty-ZR coordinate text. {0} is the ZR that has no
        ' distances.
        Ajoute("Lecture distances - ZR {0} vide", "Reading distances - ZR {0} empty",
               "Lectura de distancias - ZR {0} vacía", "Lettura distanze - ZR {0} vuota",
               "Afstanden lezen - ZR {0} leeg", "Lectura de distàncies - ZR {0} buida")

        ' The same ZR, current point and total order as the other progress texts, here for the
        ' distance part of a read.
        Ajoute("Lecture distances - ZR {0} - point {1} / {2}",
               "Reading distances - ZR {0} - point {1} / {2}",
               "Lectura de distancias - ZR {0} - punto {1} / {2}",
               "Lettura distanze - ZR {0} - punto {1} / {2}",
               "Afstanden lezen - ZR {0} - punt {1} / {2}",
               "Lectura de distàncies - ZR {0} - punt {1} / {2}")

        ' One placeholder, the ZR whose distances were read. This is the read counterpart of the
        ' distances-sent text.
        Ajoute("Distances ZR {0} lues", "ZR {0} distances read", "Distancias de la ZR {0} leídas",
               "Distanze ZR {0} lette", "Afstanden ZR {0} gelezen", "Distàncies de la ZR {0} llegides")

        ' A step text for updating the displayed data after a read, with no placeholder and a
        ' trailing ellipsis in each language.
        Ajoute("Mise à jour des données affichées...",
               "Updating the displayed data...",
               "Actualizando los datos mostrados...",
               "Aggiornamento dei dati visualizzati...",
               "Weergegeven gegevens bijwerken...",
               "Actualitzant les dades mostrades...")

        ' The outcome text for the whole read. It has the same shape as the send-side finished
        ' text, with no ZR number because it covers the whole read.
        Ajoute("Lecture fichier combiné terminée",
               "Combined file reading finished",
               "Lectura del archivo combinado terminada",
               "Lettura del file combinato terminata",
               "Uitlezen van gecombineerd bestand voltooid",
               "Lectura de l'arxiu combinat acabada")

        ' The short read counterpart of Transmission effectuée, with no placeholder.
        Ajoute("Lecture effectuée", "Reading completed", "Lectura realizada",
               "Lettura effettuata", "Uitlezen voltooid", "Lectura feta")

        ' A short read error text without detail. The next entry carries the cause in {0}.
        Ajoute("Erreur lecture", "Reading error", "Error de lectura", "Errore di lettura",
               "Leesfout", "Error de lectura")

        ' {0} takes the cause of the read failure. The French text keeps its space before the
        ' colon, while the other languages do not.
        Ajoute("Erreur de lecture : {0}", "Reading error: {0}", "Error de lectura: {0}",
               "Errore di lettura: {0}", "Leesfout: {0}", "Error de lectura: {0}")

        ' The title for the distances-only send. The texts from here to the distances-only error
        ' text below form a separate set from the combined-file send texts.
        Ajoute("Envoi distances seules vers DRATETIA",
               "Sending distances only to DRATETIA",
               "Envío de solo distancias al DRATETIA",
               "Invio delle sole distanze all'DRATETIA",
               "Alleen afstanden naar DRATETIA verzenden",
               "Enviament de només distàncies a l'DRATETIA")

        ' The request text for the distances-only send. French uses the curly apostrophe ’ in
        ' d’envoi and in l’DRATETIA, and that exact character belongs to the French string.
        Ajoute("Demande d’envoi des distances seules à l’DRATETIA...",
               "Asking the DRATETIA to receive distances only...",
               "Solicitando al DRATETIA el envío de solo distancias...",
               "Richiesta all'DRATETIA di ricevere le sole distanze...",
               "DRATETIA vragen alleen afstanden te ontvangen...",
               "Demanant a l'DRATETIA que rebi només distàncies...")

        ' {0} is the ZR, {1} its point count and {2} the maximum allowed for manual adjustment.
        Ajoute("ZR {0} : trop de points ({1})." & vbCrLf & "Maximum autorisé en recalage manuel : {2} points.",
               "ZR {0}: too many points ({1})." & vbCrLf & "Maximum allowed for manual adjustment: {2} points.",
               "ZR {0}: demasiados puntos ({1})." & vbCrLf & "Máximo permitido en recalibración manual: {2} puntos.",
               "ZR {0}: troppi punti ({1})." & vbCrLf & "Massimo consentito in ricalibrazione manuale: {2} punti.",
               "ZR {0}: te veel punten ({1})." & vbCrLf & "Maximum toegestaan bij handmatige bijstelling: {2} punten.",
               "ZR {0}: massa punts ({1})." & vbCrLf & "Màxim permès en recalibratge manual: {2} punts.")

        ' {1} and {2} are the current point and the total for the ZR in {0}.
        Ajoute("Envoi distances seules - ZR {0} - point {1} / {2}",
               "Sending distances only - ZR {0} - point {1} / {2}",
               "Envío de solo distancias - ZR {0} - punto {1} / {2}",
               "Invio sole distanze - ZR {0} - punto {1} / {2}",
               "Alleen afstanden verzenden - ZR {0} - punt {1} / {2}",
               "Enviament de només distàncies - ZR {0} - punt {1} / {2}")

        ' One placeholder, the ZR. The English text reads ZR {0} distances only sent, so word
        ' order varies, but a single {0} remains in each language.
        Ajoute("Distances seules ZR {0} envoyées", "ZR {0} distances only sent",
               "Solo distancias de la ZR {0} enviadas", "Sole distanze ZR {0} inviate",
               "Alleen afstanden ZR {0} verzonden", "Només distàncies de la ZR {0} enviades")

        ' The ellipsis marks the finishing step of the distances-only send while it is still under
        ' way.
        Ajoute("Finalisation de l’envoi distances seules...",
               "Finishing sending distances only...",
               "Finalizando el envío de solo distancias...",
               "Completamento dell'invio delle sole distanze...",
               "Verzenden van alleen afstanden afronden...",
               "Finalitzant l'enviament de només distàncies...")

        ' The outcome text for the distances-only send, with no placeholder.
        Ajoute("Envoi distances seules terminé",
               "Sending distances only finished",
               "Envío de solo distancias terminado",
               "Invio delle sole distanze terminato",
               "Verzenden van alleen afstanden voltooid",
               "Enviament de només distàncies acabat")

        ' {0} takes the cause. Compare the general Erreur d’envoi : {0} text above, which does not
        ' name the distances-only send.
        Ajoute("Erreur d’envoi distances seules : {0}",
               "Error sending distances only: {0}",
               "Error al enviar solo distancias: {0}",
               "Errore di invio delle sole distanze: {0}",
               "Fout bij verzenden van alleen afstanden: {0}",
               "Error en enviar només distàncies: {0}")

        ' The 70 is literal here too, in every language.
        Ajoute("Maximum 70 changements de moyenne par ZR.",
               "Maximum 70 average changes per ZR.",
               "Máximo 70 cambios de media por ZR.",
               "Massimo 70 cambi di media per ZR.",
               "Maximaal 70 gemiddeldewissels per ZR.",
               "Màxim 70 canvis de mitjana per ZR.")

        ' A one-word label with no placeholder. It uses the same noun as the averages texts below:
        ' medias, medie, gemiddelden and mitjanes.
        Ajoute("Moyennes", "Averages", "Medias", "Medie", "Gemiddelden", "Mitjanes")

        ' {0} is the number of the line where a negative distance was found. The text names a
        ' line, not a point or a ZR.
        Ajoute("Distance négative à la ligne {0}",
               "Negative distance on line {0}",
               "Distancia negativa en la línea {0}",
               "Distanza negativa alla riga {0}",
               "Negatieve afstand op regel {0}",
               "Distància negativa a la línia {0}")

        ' The same shape as the negative-distance text. {0} is again the line, and only the fault
        ' that is named changes.
        Ajoute("Moyenne invalide à la ligne {0}",
               "Invalid average on line {0}",
               "Media no válida en la línea {0}",
               "Media non valida alla riga {0}",
               "Ongeldig gemiddelde op regel {0}",
               "Mitjana no vàlida a la línia {0}")

        ' {0} is the per-ZR display limit. It is a placeholder here, while the limit of 70 in the
        ' averages texts is literal text.
        Ajoute("Maximum {0} points affichables par ZR.",
               "Maximum {0} displayable points per ZR.",
               "Máximo {0} puntos visibles por ZR.",
               "Massimo {0} punti visualizzabili per ZR.",
               "Maximaal {0} weer te geven punten per ZR.",
               "Màxim {0} punts visibles per ZR.")

        ' No placeholder. The text covers the case where there is no ZR of averages to send.
        Ajoute("Aucune ZR de moyennes à envoyer.",
               "No average ZR to send.",
               "No hay ninguna ZR de medias que enviar.",
               "Nessuna ZR di medie da inviare.",
               "Geen ZR met gemiddelden om te verzenden.",
               "No hi ha cap ZR de mitjanes per enviar.")

        ' A short averages-send title, in the same action wording as Envoi fichier combiné above.
        Ajoute("Envoi moyennes",
               "Send averages",
               "Envío de medias",
               "Invio medie",
               "Gemiddelden verzenden",
               "Enviament de mitjanes")

        ' The three lines are joined with vbCrLf in every language. {0} is the number of the ZR
        ' that is not loaded while a later ZR must still be sent.
        Ajoute("Le protocole DRATETIA moyennes impose un envoi continu depuis la ZR 1." & vbCrLf &
               "La ZR {0} n'est pas chargée, mais une ZR suivante doit être envoyée." & vbCrLf &
               "Chargez aussi les ZR précédentes ou utilisez la RAZ moyennes DRATETIA.",
               "The DRATETIA averages protocol requires sending continuously from ZR 1." & vbCrLf &
               "ZR {0} is not loaded, but a following ZR must be sent." & vbCrLf &
               "Also load the previous ZRs or use the DRATETIA averages reset.",
               "El protocolo de medias del DRATETIA exige un envío continuo desde la ZR 1." & vbCrLf &
               "La ZR {0} no está cargada, pero hay que enviar una ZR posterior." & vbCrLf &
               "Cargue también las ZR anteriores o use el borrado de medias del DRATETIA.",
               "Il protocollo medie dell'DRATETIA richiede un invio continuo dalla ZR 1." & vbCrLf &
               "La ZR {0} non è caricata, ma deve essere inviata una ZR successiva." & vbCrLf &
               "Caricare anche le ZR precedenti o usare l'azzeramento medie DRATETIA.",
               "Het gemiddelden-protocol van de DRATETIA vereist een doorlopende verzending vanaf ZR 1." & vbCrLf &
               "ZR {0} is niet geladen, maar een volgende ZR moet worden verzonden." & vbCrLf &
               "Laad ook de vorige ZR's of gebruik het wissen van de DRATETIA-gemiddelden.",
               "El protocol de mitjanes de l'DRATETIA exigeix un enviament continu des de la ZR 1." & vbCrLf &
               "La ZR {0} no està carregada, però s'ha d'enviar una ZR posterior." & vbCrLf &
               "Carregueu també les ZR anteriors o feu servir l'esborrat de mitjanes de l'DRATETIA.")

        ' A title form that names the destination, next to the shorter Envoi moyennes label. The
        ' averages send texts that follow cover the request, change distances, speeds, finishing
        ' and errors, in that order in the table.
        Ajoute("Envoi moyennes vers DRATETIA",
               "Sending averages to DRATETIA",
               "Envío de medias al DRATETIA",
               "Invio delle medie all'DRATETIA",
               "Gemiddelden naar DRATETIA verzenden",
               "Enviament de mitjanes a l'DRATETIA")

        ' The request text for the averages send, with curly apostrophes in the French string and
        ' a trailing ellipsis in each language.
        Ajoute("Demande d’envoi des moyennes à l’DRATETIA...",
               "Asking the DRATETIA to receive the averages...",
               "Solicitando al DRATETIA la recepción de las medias...",
               "Richiesta all'DRATETIA di ricevere le medie...",
               "DRATETIA vragen de gemiddelden te ontvangen...",
               "Demanant a l'DRATETIA que rebi les mitjanes...")

        ' The step text for the first part of the averages send, the distances where the average
        ' changes. It has no placeholder.
        Ajoute("Envoi des distances de changement de moyenne...",
               "Sending average change distances...",
               "Enviando las distancias de cambio de media...",
               "Invio delle distanze di cambio media...",
               "Afstanden van gemiddeldewissels verzenden...",
               "Enviant les distàncies de canvi de mitjana...")

        ' {0} is the ZR and {1} the number of average changes found. The maximum of 70 is literal
        ' text.
        Ajoute("ZR {0} : trop de changements de moyenne ({1})." & vbCrLf & "Maximum prévu : 70 changements.",
               "ZR {0}: too many average changes ({1})." & vbCrLf & "Maximum: 70 changes.",
               "ZR {0}: demasiados cambios de media ({1})." & vbCrLf & "Máximo previsto: 70 cambios.",
               "ZR {0}: troppi cambi di media ({1})." & vbCrLf & "Massimo previsto: 70 cambi.",
               "ZR {0}: te veel gemiddeldewissels ({1})." & vbCrLf & "Maximum: 70 wissels.",
               "ZR {0}: massa canvis de mitjana ({1})." & vbCrLf & "Màxim previst: 70 canvis.")

        ' {1} and {2} count average changes, not route points.
        Ajoute("Envoi distances moyennes - ZR {0} - changement {1} / {2}",
               "Sending average distances - ZR {0} - change {1} / {2}",
               "Envío de distancias de media - ZR {0} - cambio {1} / {2}",
               "Invio distanze medie - ZR {0} - cambio {1} / {2}",
               "Gemiddelde-afstanden verzenden - ZR {0} - wissel {1} / {2}",
               "Enviament de distàncies de mitjana - ZR {0} - canvi {1} / {2}")

        ' One placeholder, the ZR whose average-change distances were sent.
        Ajoute("Distances moyennes ZR {0} envoyées", "ZR {0} average distances sent",
               "Distancias de media de la ZR {0} enviadas", "Distanze medie ZR {0} inviate",
               "Gemiddelde-afstanden ZR {0} verzonden", "Distàncies de mitjana de la ZR {0} enviades")

        ' {1} is the number of the average change whose acknowledgement failed.
        Ajoute("Échec accusé réception distance moyenne." & vbCrLf & "ZR {0}, changement {1}",
               "Average distance acknowledgement failed." & vbCrLf & "ZR {0}, change {1}",
               "Fallo en el acuse de recibo de la distancia de media." & vbCrLf & "ZR {0}, cambio {1}",
               "Conferma di ricezione della distanza media non riuscita." & vbCrLf & "ZR {0}, cambio {1}",
               "Ontvangstbevestiging van gemiddelde-afstand mislukt." & vbCrLf & "ZR {0}, wissel {1}",
               "Error en l'acusament de recepció de la distància de mitjana." & vbCrLf & "ZR {0}, canvi {1}")

        ' The step text between the two parts of the averages send, after the change distances and
        ' before the speeds. It has no placeholder.
        Ajoute("Passage à l’envoi des vitesses moyennes...",
               "Switching to sending average speeds...",
               "Pasando al envío de las velocidades medias...",
               "Passaggio all'invio delle velocità medie...",
               "Overschakelen naar verzenden van gemiddelde snelheden...",
               "Passant a l'enviament de les velocitats mitjanes...")

        ' {0} is the ZR and {1} the number of averages found. The maximum of 70 is literal text,
        ' as in the change-count message.
        Ajoute("ZR {0} : trop de moyennes ({1})." & vbCrLf & "Maximum prévu : 70 changements.",
               "ZR {0}: too many averages ({1})." & vbCrLf & "Maximum: 70 changes.",
               "ZR {0}: demasiadas medias ({1})." & vbCrLf & "Máximo previsto: 70 cambios.",
               "ZR {0}: troppe medie ({1})." & vbCrLf & "Massimo previsto: 70 cambi.",
               "ZR {0}: te veel gemiddelden ({1})." & vbCrLf & "Maximum: 70 wissels.",
               "ZR {0}: massa mitjanes ({1})." & vbCrLf & "Màxim previst: 70 canvis.")

        ' {1} and {2} count average changes for the ZR in {0}.
        Ajoute("Envoi vitesses moyennes - ZR {0} - changement {1} / {2}",
               "Sending average speeds - ZR {0} - change {1} / {2}",
               "Envío de velocidades medias - ZR {0} - cambio {1} / {2}",
               "Invio velocità medie - ZR {0} - cambio {1} / {2}",
               "Gemiddelde snelheden verzenden - ZR {0} - wissel {1} / {2}",
               "Enviament de velocitats mitjanes - ZR {0} - canvi {1} / {2}")

        ' One placeholder, the ZR whose average speeds were sent. This is the speed counterpart of
        ' the average-distances-sent text above.
        Ajoute("Vitesses moyennes ZR {0} envoyées", "ZR {0} average speeds sent",
               "Velocidades medias de la ZR {0} enviadas", "Velocità medie ZR {0} inviate",
               "Gemiddelde snelheden ZR {0} verzonden", "Velocitats mitjanes de la ZR {0} enviades")

        ' {1} is the number of the average change whose speed was not acknowledged.
        Ajoute("Échec accusé réception vitesse moyenne." & vbCrLf & "ZR {0}, changement {1}",
               "Average speed acknowledgement failed." & vbCrLf & "ZR {0}, change {1}",
               "Fallo en el acuse de recibo de la velocidad media." & vbCrLf & "ZR {0}, cambio {1}",
               "Conferma di ricezione della velocità media non riuscita." & vbCrLf & "ZR {0}, cambio {1}",
               "Ontvangstbevestiging van gemiddelde snelheid mislukt." & vbCrLf & "ZR {0}, wissel {1}",
               "Error en l'acusament de recepció de la velocitat mitjana." & vbCrLf & "ZR {0}, canvi {1}")

        ' The ellipsis marks the finishing step of the averages send.
        Ajoute("Finalisation de l’envoi des moyennes...",
               "Finishing sending the averages...",
               "Finalizando el envío de las medias...",
               "Completamento dell'invio delle medie...",
               "Verzenden van gemiddelden afronden...",
               "Finalitzant l'enviament de les mitjanes...")

        ' The outcome text with no placeholder. The longer Moyennes envoyées dialog text further
        ' down tells the user what the DRATETIA does after receiving the averages.
        Ajoute("Envoi moyennes terminé",
               "Sending averages finished",
               "Envío de medias terminado",
               "Invio delle medie terminato",
               "Verzenden van gemiddelden voltooid",
               "Enviament de mitjanes acabat")

        ' A short error heading for the averages send. The next entry gives the cause in {0}.
        Ajoute("Erreur transmission moyennes",
               "Averages transmission error",
               "Error de transmisión de medias",
               "Errore di trasmissione medie",
               "Transmissiefout gemiddelden",
               "Error de transmissió de mitjanes")

        ' {0} takes the cause of the averages send failure. French keeps its space before the
        ' colon.
        Ajoute("Erreur d’envoi moyennes : {0}",
               "Error sending averages: {0}",
               "Error al enviar las medias: {0}",
               "Errore di invio delle medie: {0}",
               "Fout bij verzenden van gemiddelden: {0}",
               "Error en enviar les mitjanes: {0}")

        ' The outcome text for an averages reset, with no placeholder.
        Ajoute("Moyennes réinitialisées.",
               "Averages reset.",
               "Medias reiniciadas.",
               "Medie reimpostate.",
               "Gemiddelden teruggezet.",
               "Mitjanes reiniciades.")

        ' A precondition text: resetting the averages needs the DRATETIA connected first. It has
        ' no placeholder.
        Ajoute("Veuillez connecter l'DRATETIA avant de remettre les moyennes à zéro.",
               "Please connect the DRATETIA before resetting the averages.",
               "Conecte el DRATETIA antes de poner las medias a cero.",
               "Collegare l'DRATETIA prima di azzerare le medie.",
               "Sluit de DRATETIA aan voordat u de gemiddelden op nul zet.",
               "Connecteu l'DRATETIA abans de posar les mitjanes a zero.")

        ' A short label. In Dutch the device name comes first and is joined with a hyphen, while
        ' in the other languages it follows the noun.
        Ajoute("Moyennes DRATETIA", "DRATETIA averages", "Medias DRATETIA", "Medie DRATETIA", "DRATETIA-gemiddelden", "Mitjanes DRATETIA")

        ' No placeholder. It speaks of this ZR, so the ZR number is not part of the message.
        Ajoute("Aucun point GPS à afficher pour cette ZR.",
               "No GPS point to display for this ZR.",
               "No hay ningún punto GPS que mostrar para esta ZR.",
               "Nessun punto GPS da visualizzare per questa ZR.",
               "Geen GPS-punt om te tonen voor deze ZR.",
               "No hi ha cap punt GPS per mostrar en aquesta ZR.")

        ' The longer form of the no-GPS-point text. It says no point of the ZR has coordinates and
        ' asks for a file with coordinates to be loaded first.
        Ajoute("Aucun point de cette ZR n'a de coordonnées GPS. Charge d'abord un fichier avec coordonnées.",
               "No point of this ZR has GPS coordinates. First load a file with coordinates.",
               "Ningún punto de esta ZR tiene coordenadas GPS. Cargue primero un archivo con coordenadas.",
               "Nessun punto di questa ZR ha coordinate GPS. Caricare prima un file con coordinate.",
               "Geen enkel punt van deze ZR heeft GPS-coördinaten. Laad eerst een bestand met coördinaten.",
               "Cap punt d'aquesta ZR no té coordenades GPS. Carregueu primer un arxiu amb coordenades.")

        ' The title for the GPS point reset. The texts from here to the reset error text below
        ' form its set, including the erase-time and partial-erase texts.
        Ajoute("Mise à zéro des points GPS",
               "Resetting GPS points",
               "Puesta a cero de los puntos GPS",
               "Azzeramento dei punti GPS",
               "GPS-punten op nul zetten",
               "Posada a zero dels punts GPS")

        ' The request text for the reset, with an ellipsis and the curly apostrophe in French.
        Ajoute("Demande de mise à zéro à l’DRATETIA...",
               "Asking the DRATETIA to reset...",
               "Solicitando la puesta a cero al DRATETIA...",
               "Richiesta di azzeramento all'DRATETIA...",
               "DRATETIA vragen op nul te zetten...",
               "Demanant la posada a zero a l'DRATETIA...")

        ' {0} is the number of seconds shown while erasing. The "about 40 s" is literal text in
        ' every language.
        Ajoute("Effacement des distances (DRATETIA) et des coordonnées (module GPS) : {0} s (environ 40 s)",
               "Erasing distances (DRATETIA) and coordinates (GPS module): {0} s (about 40 s)",
               "Borrando las distancias (DRATETIA) y las coordenadas (módulo GPS): {0} s (unos 40 s)",
               "Cancellazione delle distanze (DRATETIA) e delle coordinate (modulo GPS): {0} s (circa 40 s)",
               "Afstanden (DRATETIA) en coördinaten (GPS-module) wissen: {0} s (ongeveer 40 s)",
               "Esborrant les distàncies (DRATETIA) i les coordenades (mòdul GPS): {0} s (uns 40 s)")

        ' Short status form of the dialog text below. Both say the distances were erased and the
        ' coordinates were not.
        Ajoute("Distances effacées, mais le module GPS n’a pas répondu : coordonnées non effacées",
               "Distances erased, but the GPS module did not answer: coordinates not erased",
               "Distancias borradas, pero el módulo GPS no ha respondido: coordenadas no borradas",
               "Distanze cancellate, ma il modulo GPS non ha risposto: coordinate non cancellate",
               "Afstanden gewist, maar de GPS-module antwoordde niet: coördinaten niet gewist",
               "Distàncies esborrades, però el mòdul GPS no ha respost: coordenades no esborrades")

        ' The dialog form of the status text above, split into two lines by vbCrLf.
        Ajoute("Les distances de l’DRATETIA sont effacées, mais le module GPS n’a pas répondu." & vbCrLf &
               "Ses coordonnées ne sont pas effacées : vérifiez qu’il est branché et recommencez.",
               "The DRATETIA distances are erased, but the GPS module did not answer." & vbCrLf &
               "Its coordinates are not erased: check that it is connected and try again.",
               "Las distancias del DRATETIA están borradas, pero el módulo GPS no ha respondido." & vbCrLf &
               "Sus coordenadas no están borradas: compruebe que está conectado y vuelva a intentarlo.",
               "Le distanze dell'DRATETIA sono cancellate, ma il modulo GPS non ha risposto." & vbCrLf &
               "Le sue coordinate non sono cancellate: verificare che sia collegato e riprovare.",
               "De afstanden van de DRATETIA zijn gewist, maar de GPS-module antwoordde niet." & vbCrLf &
               "De coördinaten zijn niet gewist: controleer of de module aangesloten is en probeer opnieuw.",
               "Les distàncies de l'DRATETIA estan esborrades, però el mòdul GPS no ha respost." & vbCrLf &
               "Les seves coordenades no estan esborrades: comproveu que està connectat i torneu-ho a provar.")

        ' The outcome text when the reset completes, with no placeholder. The
        ' distances-erased-but-GPS-silent texts above cover the case where only part of the erase
        ' was done.
        Ajoute("Mise à zéro des points GPS terminée",
               "GPS points reset finished",
               "Puesta a cero de los puntos GPS terminada",
               "Azzeramento dei punti GPS terminato",
               "GPS-punten op nul gezet",
               "Posada a zero dels punts GPS acabada")

        ' A timeout text specific to the reset. It is separate from the general communication
        ' timeout text near the top.
        Ajoute("Timeout pendant la mise à zéro des points GPS",
               "Timeout while resetting GPS points",
               "Tiempo de espera agotado durante la puesta a cero de los puntos GPS",
               "Timeout durante l'azzeramento dei punti GPS",
               "Time-out tijdens het op nul zetten van de GPS-punten",
               "Temps d'espera esgotat durant la posada a zero dels punts GPS")

        ' A short reset error heading. The detailed text that follows gives the cause in {0}.
        Ajoute("Erreur mise à zéro", "Reset error", "Error de puesta a cero", "Errore di azzeramento",
               "Fout bij op nul zetten", "Error de posada a zero")

        ' {0} takes the cause of the reset failure.
        Ajoute("Erreur mise à zéro des points GPS : {0}",
               "Error resetting GPS points: {0}",
               "Error en la puesta a cero de los puntos GPS: {0}",
               "Errore nell'azzeramento dei punti GPS: {0}",
               "Fout bij op nul zetten van GPS-punten: {0}",
               "Error en la posada a zero dels punts GPS: {0}")

        ' The title for loading the DRATETIA texts. The entries from here to the load error text
        ' below belong to that set.
        Ajoute("Chargement des textes de l’DRATETIA",
               "Loading the DRATETIA texts",
               "Carga de los textos del DRATETIA",
               "Caricamento dei testi dell'DRATETIA",
               "Teksten van de DRATETIA laden",
               "Càrrega dels textos de l'DRATETIA")

        ' The request text for the text load, with curly apostrophes in French and a trailing
        ' ellipsis.
        Ajoute("Demande de chargement des textes à l’DRATETIA...",
               "Asking the DRATETIA to load the texts...",
               "Solicitando al DRATETIA la carga de los textos...",
               "Richiesta all'DRATETIA di caricare i testi...",
               "DRATETIA vragen de teksten te laden...",
               "Demanant a l'DRATETIA que carregui els textos...")

        ' {0} is the current packet and {1} the packet total.
        Ajoute("Textes : paquet {0} / {1}",
               "Texts: packet {0} / {1}",
               "Textos: paquete {0} / {1}",
               "Testi: pacchetto {0} / {1}",
               "Teksten: pakket {0} / {1}",
               "Textos: paquet {0} / {1}")

        ' {0} is the packet whose check failed.
        Ajoute("Échec du contrôle des textes (paquet {0}).",
               "Text check failed (packet {0}).",
               "Fallo en la comprobación de los textos (paquete {0}).",
               "Controllo dei testi non riuscito (pacchetto {0}).",
               "Controle van de teksten mislukt (pakket {0}).",
               "Error en la comprovació dels textos (paquet {0}).")

        ' Four placeholders in this order: number of texts, number of languages, version, size in
        ' bytes.
        Ajoute("{0} textes, {1} langues, version {2}, {3} octets",
               "{0} texts, {1} languages, version {2}, {3} bytes",
               "{0} textos, {1} idiomas, versión {2}, {3} bytes",
               "{0} testi, {1} lingue, versione {2}, {3} byte",
               "{0} teksten, {1} talen, versie {2}, {3} bytes",
               "{0} textos, {1} idiomes, versió {2}, {3} bytes")

        ' {0} fills in after the colon in every language.
        Ajoute("Textes chargés : {0}", "Texts loaded: {0}", "Textos cargados: {0}",
               "Testi caricati: {0}", "Teksten geladen: {0}", "Textos carregats: {0}")

        ' The short status form of the version mismatch. VERSION stays in capitals and
        ' untranslated in every language, as in the three-line dialog text that follows.
        Ajoute("Textes chargés, mais leur VERSION n’est pas celle attendue par l’DRATETIA",
               "Texts loaded, but their VERSION is not the one expected by the DRATETIA",
               "Textos cargados, pero su VERSION no es la que espera el DRATETIA",
               "Testi caricati, ma la loro VERSION non è quella attesa dall'DRATETIA",
               "Teksten geladen, maar hun VERSION is niet die welke de DRATETIA verwacht",
               "Textos carregats, però la seva VERSION no és la que espera l'DRATETIA")

        ' The file name textes_dratetia.txt and the word VERSION stay untranslated and in capitals in
        ' every language.
        Ajoute("Les textes sont chargés, mais la VERSION de textes_dratetia.txt n’est pas celle" & vbCrLf &
               "du programme de l’DRATETIA : l’DRATETIA ne les utilisera pas." & vbCrLf &
               "Prenez le fichier de textes qui va avec ce programme.",
               "The texts are loaded, but the VERSION of textes_dratetia.txt does not match" & vbCrLf &
               "the DRATETIA program: the DRATETIA will not use them." & vbCrLf &
               "Use the texts file that goes with this program.",
               "Los textos están cargados, pero la VERSION de textes_dratetia.txt no corresponde" & vbCrLf &
               "al programa del DRATETIA: el DRATETIA no los usará." & vbCrLf &
               "Use el archivo de textos que corresponde a este programa.",
               "I testi sono caricati, ma la VERSION di textes_dratetia.txt non corrisponde" & vbCrLf &
               "al programma dell'DRATETIA: l'DRATETIA non li userà." & vbCrLf &
               "Usare il file dei testi che va con questo programma.",
               "De teksten zijn geladen, maar de VERSION van textes_dratetia.txt past niet" & vbCrLf &
               "bij het programma van de DRATETIA: de DRATETIA zal ze niet gebruiken." & vbCrLf &
               "Gebruik het tekstbestand dat bij dit programma hoort.",
               "Els textos estan carregats, però la VERSION de textes_dratetia.txt no correspon" & vbCrLf &
               "al programa de l'DRATETIA: l'DRATETIA no els farà servir." & vbCrLf &
               "Feu servir l'arxiu de textos que va amb aquest programa.")

        ' This entry and the next differ only in the apostrophe (’ here, ' in the next one). They
        ' are two distinct French strings that carry the same translations.
        Ajoute("Textes de l’DRATETIA", "DRATETIA texts", "Textos del DRATETIA", "Testi dell'DRATETIA",
               "Teksten van de DRATETIA", "Textos de l'DRATETIA")

        Ajoute("Textes de l'DRATETIA", "DRATETIA texts", "Textos del DRATETIA", "Testi dell'DRATETIA",
               "Teksten van de DRATETIA", "Textos de l'DRATETIA")

        ' A timeout text specific to the text load. It has no placeholder.
        Ajoute("Timeout pendant le chargement des textes",
               "Timeout while loading the texts",
               "Tiempo de espera agotado durante la carga de los textos",
               "Timeout durante il caricamento dei testi",
               "Time-out tijdens het laden van de teksten",
               "Temps d'espera esgotat durant la càrrega dels textos")

        ' A short heading for a text load error. The next entry gives the cause in {0}.
        Ajoute("Erreur textes", "Texts error", "Error de textos", "Errore testi", "Fout teksten",
               "Error de textos")

        ' {0} takes the cause of the load failure. French keeps its space before the colon.
        Ajoute("Erreur chargement des textes : {0}",
               "Error loading the texts: {0}",
               "Error al cargar los textos: {0}",
               "Errore nel caricamento dei testi: {0}",
               "Fout bij laden van de teksten: {0}",
               "Error en carregar els textos: {0}")

        ' vbCrLf & vbCrLf leaves a blank line before the yes/no question, in every language.
        Ajoute("Les textes de l'écran de l'DRATETIA sont absents ou ne correspondent pas à son programme" & vbCrLf &
               "(c'est normal après une mise à jour du firmware)." & vbCrLf & vbCrLf &
               "Les charger maintenant ? (quelques secondes)",
               "The DRATETIA screen texts are missing or do not match its program" & vbCrLf &
               "(this is normal after a firmware update)." & vbCrLf & vbCrLf &
               "Load them now? (a few seconds)",
               "Los textos de la pantalla del DRATETIA faltan o no corresponden a su programa" & vbCrLf &
               "(es normal después de una actualización del firmware)." & vbCrLf & vbCrLf &
               "¿Cargarlos ahora? (unos segundos)",
               "I testi dello schermo dell'DRATETIA mancano o non corrispondono al suo programma" & vbCrLf &
               "(è normale dopo un aggiornamento del firmware)." & vbCrLf & vbCrLf &
               "Caricarli ora? (qualche secondo)",
               "De schermteksten van de DRATETIA ontbreken of passen niet bij het programma" & vbCrLf &
               "(dit is normaal na een firmware-update)." & vbCrLf & vbCrLf &
               "Nu laden? (enkele seconden)",
               "Els textos de la pantalla de l'DRATETIA falten o no corresponen al seu programa" & vbCrLf &
               "(és normal després d'una actualització del firmware)." & vbCrLf & vbCrLf &
               "Carregar-los ara? (uns segons)")

        ' The 20 seconds is literal text in each language and is not filled in. A blank line
        ' follows the first sentence.
        Ajoute("L'DRATETIA ne répond pas." & vbCrLf & vbCrLf &
               "Éteignez l'DRATETIA, rallumez-le avec le câble branché, puis cliquez sur Connecter dans les 20 secondes." & vbCrLf &
               "Si ça ne marche toujours pas, vérifiez le port choisi.",
               "The DRATETIA does not answer." & vbCrLf & vbCrLf &
               "Switch the DRATETIA off, switch it on again with the cable plugged in, then click Connect within 20 seconds." & vbCrLf &
               "If it still does not work, check the selected port.",
               "El DRATETIA no responde." & vbCrLf & vbCrLf &
               "Apague el DRATETIA, vuelva a encenderlo con el cable conectado y haga clic en Conectar en los 20 segundos siguientes." & vbCrLf &
               "Si sigue sin funcionar, compruebe el puerto elegido.",
               "L'DRATETIA non risponde." & vbCrLf & vbCrLf &
               "Spegnere l'DRATETIA, riaccenderlo con il cavo collegato, poi cliccare su Connetti entro 20 secondi." & vbCrLf &
               "Se non funziona ancora, verificare la porta scelta.",
               "De DRATETIA antwoordt niet." & vbCrLf & vbCrLf &
               "Zet de DRATETIA uit, zet hem weer aan met de kabel aangesloten en klik binnen 20 seconden op Verbinden." & vbCrLf &
               "Werkt het nog steeds niet, controleer dan de gekozen poort.",
               "L'DRATETIA no respon." & vbCrLf & vbCrLf &
               "Apagueu l'DRATETIA, torneu-lo a encendre amb el cable connectat i feu clic a Connectar en els 20 segons següents." & vbCrLf &
               "Si encara no funciona, comproveu el port triat.")

        ' {0} is the port that could not be opened.
        Ajoute("Impossible d'ouvrir le port {0} : il est peut-être utilisé par un autre logiciel.",
               "Unable to open port {0}: it may be in use by another program.",
               "No se puede abrir el puerto {0}: quizá lo esté usando otro programa.",
               "Impossibile aprire la porta {0}: forse è usata da un altro programma.",
               "Kan poort {0} niet openen: misschien gebruikt een ander programma hem.",
               "No es pot obrir el port {0}: potser l'està fent servir un altre programa.")

        ' No placeholder. It names the same Connect button as the no-answer text above: Connecter,
        ' Connect, Conectar, Connetti, Verbinden, Connectar. A different button wording means
        ' editing both entries.
        Ajoute("Éteignez puis rallumez l'DRATETIA (il attend peut-être encore la suite), et cliquez sur Connecter avant de recommencer.",
               "Switch the DRATETIA off and on again (it may still be waiting for the rest), and click Connect before trying again.",
               "Apague y vuelva a encender el DRATETIA (quizá siga esperando el resto) y haga clic en Conectar antes de volver a intentarlo.",
               "Spegnere e riaccendere l'DRATETIA (forse aspetta ancora il seguito) e cliccare su Connetti prima di riprovare.",
               "Zet de DRATETIA uit en weer aan (misschien wacht hij nog op de rest) en klik op Verbinden voordat u het opnieuw probeert.",
               "Apagueu i torneu a encendre l'DRATETIA (potser encara espera la resta) i feu clic a Connectar abans de tornar-ho a provar.")

        ' The 5 minutes is literal text in each language. A blank line follows the first sentence.
        Ajoute("Moyennes envoyées." & vbCrLf & vbCrLf &
               "L'DRATETIA les enregistre maintenant (son écran affiche ENREGISTREMENT..., jusqu'à 5 minutes), puis redémarre tout seul." & vbCrLf &
               "Ne l'éteignez pas avant qu'il ait redémarré.",
               "Averages sent." & vbCrLf & vbCrLf &
               "The DRATETIA is now saving them (its screen shows SAVING..., up to 5 minutes), then restarts by itself." & vbCrLf &
               "Do not switch it off before it has restarted.",
               "Medias enviadas." & vbCrLf & vbCrLf &
               "El DRATETIA las está guardando (su pantalla muestra GRABANDO..., hasta 5 minutos) y luego se reinicia solo." & vbCrLf &
               "No lo apague antes de que se haya reiniciado.",
               "Medie inviate." & vbCrLf & vbCrLf &
               "L'DRATETIA le sta registrando (lo schermo mostra REGISTRAZIONE..., fino a 5 minuti), poi si riavvia da solo." & vbCrLf &
               "Non spegnerlo prima che si sia riavviato.",
               "Gemiddelden verzonden." & vbCrLf & vbCrLf &
               "De DRATETIA slaat ze nu op (het scherm toont SAVING..., tot 5 minuten) en start daarna vanzelf opnieuw." & vbCrLf &
               "Zet hem niet uit voordat hij opnieuw is opgestart.",
               "Mitjanes enviades." & vbCrLf & vbCrLf &
               "L'DRATETIA les està desant (la pantalla mostra GRABANDO..., fins a 5 minuts) i després es reinicia sol." & vbCrLf &
               "No l'apagueu abans que s'hagi reiniciat.")

        ' No placeholder. The text covers the case where no ZR holds any point.
        Ajoute("Aucune ZR ne contient de points.",
               "No ZR contains any points.",
               "Ninguna ZR contiene puntos.",
               "Nessuna ZR contiene punti.",
               "Geen enkele ZR bevat punten.",
               "Cap ZR no conté punts.")

        ' The title for saving every ZR. The folder prompt, the root-folder refusal, the replace
        ' question and the saved-count text that follow are its texts.
        Ajoute("Enregistrer toutes les ZR",
               "Save all ZRs",
               "Guardar todas las ZR",
               "Salva tutte le ZR",
               "Alle RT's opslaan",
               "Desar totes les ZR")

        ' The example names show the pattern: folder name, then _ZR and a two-digit number, then
        ' .csv.
        Ajoute("Choisissez le dossier de la course, ou créez-en un nouveau. Les fichiers prennent son nom : Rallye truc_ZR01.csv, Rallye truc_ZR02.csv...",
               "Choose the event folder, or create a new one. The files take its name: Rally xyz_ZR01.csv, Rally xyz_ZR02.csv...",
               "Elija la carpeta de la prueba, o cree una nueva. Los archivos toman su nombre: Rally xyz_ZR01.csv, Rally xyz_ZR02.csv...",
               "Scegliere la cartella della gara, o crearne una nuova. I file prendono il suo nome: Rally xyz_ZR01.csv, Rally xyz_ZR02.csv...",
               "Kies de map van de wedstrijd, of maak een nieuwe. De bestanden krijgen de naam van de map: Rally xyz_ZR01.csv, Rally xyz_ZR02.csv...",
               "Trieu la carpeta de la prova, o creeu-ne una de nova. Els arxius prenen el seu nom: Ral·li xyz_ZR01.csv, Ral·li xyz_ZR02.csv...")

        ' No placeholder. The text rules out the root of the drive as the event folder.
        Ajoute("Choisissez ou créez un dossier pour la course (pas la racine du disque).",
               "Choose or create a folder for the event (not the root of the drive).",
               "Elija o cree una carpeta para la prueba (no la raíz del disco).",
               "Scegliere o creare una cartella per la gara (non la radice del disco).",
               "Kies of maak een map voor de wedstrijd (niet de hoofdmap van de schijf).",
               "Trieu o creeu una carpeta per a la prova (no l'arrel del disc).")

        ' {0} is a count of files, and the question sits on its own line.
        Ajoute("Le dossier contient déjà {0} fichier(s) de cette course." & vbCrLf & "Les remplacer ?",
               "The folder already contains {0} file(s) of this event." & vbCrLf & "Replace them?",
               "La carpeta ya contiene {0} archivo(s) de esta prueba." & vbCrLf & "¿Reemplazarlos?",
               "La cartella contiene già {0} file di questa gara." & vbCrLf & "Sostituirli?",
               "De map bevat al {0} bestand(en) van deze wedstrijd." & vbCrLf & "Vervangen?",
               "La carpeta ja conté {0} arxiu(s) d'aquesta prova." & vbCrLf & "Substituir-los?")

        ' {0} is the number of ZRs saved. The text ends in a colon, so whatever follows it is not
        ' part of the message.
        Ajoute("{0} ZR enregistrées dans le dossier :",
               "{0} ZR(s) saved in the folder:",
               "{0} ZR guardadas en la carpeta:",
               "{0} ZR salvate nella cartella:",
               "{0} ZR('s) opgeslagen in de map:",
               "{0} ZR desades a la carpeta:")

        ' {0} follows "ZR" in plural wording, so it holds one or more ZR numbers in a single
        ' argument.
        Ajoute("Les points de ces ZR ont été modifiés ou lus dans l'DRATETIA, mais pas enregistrés dans un fichier : ZR {0}." & vbCrLf & vbCrLf &
               "Quitter quand même ?",
               "The points of these ZRs were changed or read from the DRATETIA, but not saved to a file: ZR {0}." & vbCrLf & vbCrLf &
               "Quit anyway?",
               "Los puntos de estas ZR se han modificado o leído del DRATETIA, pero no se han guardado en un archivo: ZR {0}." & vbCrLf & vbCrLf &
               "¿Salir de todos modos?",
               "I punti di queste ZR sono stati modificati o letti dall'DRATETIA, ma non salvati in un file: ZR {0}." & vbCrLf & vbCrLf &
               "Uscire comunque?",
               "De punten van deze ZR's zijn gewijzigd of uit de DRATETIA gelezen, maar niet in een bestand opgeslagen: ZR {0}." & vbCrLf & vbCrLf &
               "Toch afsluiten?",
               "Els punts d'aquestes ZR s'han modificat o llegit de l'DRATETIA, però no s'han desat en un arxiu: ZR {0}." & vbCrLf & vbCrLf &
               "Sortir igualment?")

        ' A one-word title with no placeholder, next to the unsaved-ZR quit question above.
        Ajoute("Quitter", "Quit", "Salir", "Esci", "Afsluiten", "Sortir")

        ' The two example file names appear in every language, and the second sentence is on its
        ' own line.
        Ajoute("Aucun des fichiers choisis n'a de numéro de ZR dans son nom (par exemple Rallye_ZR01.csv ou zr 6.csv)." & vbCrLf &
               "Ouvrez-les un par un : chacun va dans la ZR affichée.",
               "None of the chosen files has a ZR number in its name (for example Rally_ZR01.csv or zr 6.csv)." & vbCrLf &
               "Open them one by one: each goes into the displayed ZR.",
               "Ninguno de los archivos elegidos tiene número de ZR en su nombre (por ejemplo Rally_ZR01.csv o zr 6.csv)." & vbCrLf &
               "Ábralos uno a uno: cada uno va a la ZR mostrada.",
               "Nessuno dei file scelti ha un numero di ZR nel nome (per esempio Rally_ZR01.csv o zr 6.csv)." & vbCrLf &
               "Aprirli uno alla volta: ognuno va nella ZR visualizzata.",
               "Geen van de gekozen bestanden heeft een ZR-nummer in de naam (bijvoorbeeld Rally_ZR01.csv of zr 6.csv)." & vbCrLf &
               "Open ze een voor een: elk bestand gaat naar de getoonde ZR.",
               "Cap dels arxius triats no té número de ZR al nom (per exemple Ral·li_ZR01.csv o zr 6.csv)." & vbCrLf &
               "Obriu-los un per un: cadascun va a la ZR mostrada.")

        ' The title for opening several files. The list headings that follow say where each file
        ' goes and which files were left aside, and why.
        Ajoute("Ouvrir plusieurs fichiers",
               "Open several files",
               "Abrir varios archivos",
               "Apri più file",
               "Meerdere bestanden openen",
               "Obrir diversos arxius")

        ' Ends in a colon, since it heads a list.
        Ajoute("Chaque fichier va dans la ZR dont le numéro est dans son nom :",
               "Each file goes into the ZR whose number is in its name:",
               "Cada archivo va a la ZR cuyo número figura en su nombre:",
               "Ogni file va nella ZR il cui numero è nel suo nome:",
               "Elk bestand gaat naar de ZR waarvan het nummer in de naam staat:",
               "Cada arxiu va a la ZR el número de la qual és al seu nom:")

        ' Short note in parentheses, meant to follow a list entry.
        Ajoute("(remplace ses points actuels)",
               "(replaces its current points)",
               "(reemplaza sus puntos actuales)",
               "(sostituisce i suoi punti attuali)",
               "(vervangt de huidige punten)",
               "(substitueix els seus punts actuals)")

        ' Heading for a list, ending in a colon.
        Ajoute("Laissés de côté, sans numéro de ZR dans le nom (à ouvrir un par un) :",
               "Left aside, no ZR number in the name (open them one by one):",
               "Descartados, sin número de ZR en el nombre (ábralos uno a uno):",
               "Esclusi, senza numero di ZR nel nome (aprirli uno alla volta):",
               "Overgeslagen, geen ZR-nummer in de naam (een voor een openen):",
               "Descartats, sense número de ZR al nom (obriu-los un per un):")

        ' Heading for a list, ending in a colon.
        Ajoute("Laissés de côté, même ZR qu'un autre fichier :",
               "Left aside, same ZR as another file:",
               "Descartados, misma ZR que otro archivo:",
               "Esclusi, stessa ZR di un altro file:",
               "Overgeslagen, zelfde ZR als een ander bestand:",
               "Descartats, mateixa ZR que un altre arxiu:")

        ' A short yes/no question with no placeholder. In Spanish the ¿ that opens the question is
        ' part of the text.
        Ajoute("Continuer ?", "Continue?", "¿Continuar?", "Continuare?", "Doorgaan?", "Continuar?")

        ' The second line states that nothing on the DRATETIA and none of the averages are touched.
        ' Every translation keeps that promise.
        Ajoute("Vider les points de toutes les ZR dans le logiciel ?" & vbCrLf &
               "(rien n'est effacé dans l'DRATETIA, et les moyennes ne sont pas touchées)",
               "Clear the points of all ZRs in the software?" & vbCrLf &
               "(nothing is erased in the DRATETIA, and the averages are not affected)",
               "¿Vaciar los puntos de todas las ZR en el programa?" & vbCrLf &
               "(no se borra nada en el DRATETIA y las medias no se tocan)",
               "Svuotare i punti di tutte le ZR nel programma?" & vbCrLf &
               "(non viene cancellato nulla nell'DRATETIA e le medie non vengono toccate)",
               "De punten van alle RT's in het programma leegmaken?" & vbCrLf &
               "(er wordt niets gewist in de DRATETIA en de gemiddelden blijven ongewijzigd)",
               "Buidar els punts de totes les ZR al programa?" & vbCrLf &
               "(no s'esborra res a l'DRATETIA i les mitjanes no es toquen)")

        ' As in the quit warning, {0} holds one or more ZR numbers after "ZR".
        Ajoute("Attention, ces ZR ne sont pas enregistrées dans un fichier : ZR {0}.",
               "Warning, these ZRs are not saved to a file: ZR {0}.",
               "Atención, estas ZR no están guardadas en un archivo: ZR {0}.",
               "Attenzione, queste ZR non sono salvate in un file: ZR {0}.",
               "Let op, deze RT's zijn niet in een bestand opgeslagen: ZR {0}.",
               "Atenció, aquestes ZR no estan desades en un arxiu: ZR {0}.")

        ' The title for clearing all ZRs, to go with the clear question and the unsaved warning
        ' above.
        Ajoute("Vider toutes les ZR", "Clear all ZRs", "Vaciar todas las ZR", "Svuota tutte le ZR",
               "Alle RT's leegmaken", "Buidar totes les ZR")

        ' The last entry, with no placeholder. It is the final text added before the table is
        ' returned, so a new message placed just above the Return is built in the same first call
        ' as all the others.
        Ajoute("Épingle : le GPS peut s'y tromper",
               "Hairpin: the GPS may be fooled",
               "Horquilla: el GPS puede equivocarse",
               "Tornante: il GPS può sbagliarsi",
               "Haarspeldbocht: de GPS kan zich vergissen",
               "Forquilla: el GPS s'hi pot equivocar")

        ' Returns the same instance now stored in tableMessages.
        Return tableMessages
    End Function
#End Region

End Class

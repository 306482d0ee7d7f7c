#!/usr/bin/env bash
# Arranca el servicio con mono-service y lo que necesita: PostgreSQL con db/ cargado (base "ahora",
# creada si no existe), el servidor SMTP de pruebas (python3-aiosmtpd) y el sustituto de las API
# (stubs/ApiServer). `bash iniciar.sh parar` lo detiene todo. Todo lo de la ejecución queda en
# AHORA_RUN (por defecto /tmp/ahora): eventlog/, correo/ (buzón SMTP), impresoras/, api/ y *.pid.
set -u
cd "$(dirname "$0")"
RUN="${AHORA_RUN:-/tmp/ahora}"
SMTP_PUERTO="${SMTP_PUERTO:-2525}"
API_PUERTO="${API_PUERTO:-8085}"

if [ "${1:-}" = parar ]; then
    for f in servicio.lock api.pid smtp.pid; do
        [ -f "$RUN/$f" ] && kill "$(cat "$RUN/$f")" 2>/dev/null && rm -f "$RUN/$f"
    done
    exit 0
fi

mkdir -p "$RUN"/{eventlog,impresoras,api,efactura,ficheros,listados}
pg_ctlcluster 15 main start 2>/dev/null
runuser -u postgres -- psql -Atqc "SELECT 1 FROM pg_database WHERE datname = 'ahora'" | grep -q 1 || bash db/crear.sh ahora || exit 1
# Parámetros del ERP que apuntan a esta máquina; los que ya existan no se tocan.
PGPASSWORD=ahora psql -X -q -h 127.0.0.1 -U ahora -d ahora -v run="$RUN" -v smtp="127.0.0.1:$SMTP_PUERTO" \
    -v api="http://127.0.0.1:$API_PUERTO/" <<'SQL' || exit 1
INSERT INTO CEESI_Configuracion (Parametro, Valor) VALUES
    ('ENVIO_CORREO_AUTOMATICO', 'ON'), ('SERVIDOR_CORREO', :'smtp'), ('SMTP_TIPO_CORREO', '3'),
    ('CUENTA_CORREO', 'servicio@ahora.local'), ('USUARIO_CORREO', 'servicio'), ('PASSWORD_CORREO', ''),
    ('NUM_FAC_ENVIO', '0'), ('ENVIO_CORREO_AUTOMATIVO_MAXERROR_AVISO', '3'), ('EFACTURA_CORREO_USUARIO', 'OFF'),
    ('DIRECTORIO_EFACTURA', :'run' || '/efactura'), ('PATHLISTADOS', :'run' || '/listados'),
    ('PATHFICHEROS', :'run' || '/ficheros'), ('API_URL', :'api')
ON CONFLICT (Parametro) DO NOTHING;
SQL
dotnet build src/App.vbproj -nologo -v q && dotnet build stubs/ApiServer/ApiServer.vbproj -nologo -v q || exit 1

/usr/bin/python3 -m aiosmtpd -n -l "127.0.0.1:$SMTP_PUERTO" -c aiosmtpd.handlers.Mailbox "$RUN/correo" &
echo $! > "$RUN/smtp.pid"
mono stubs/ApiServer/bin/Debug/net48/ApiServer.exe "$API_PUERTO" ahora-b2b secreto-b2b ahora ahora \
    "127.0.0.1:$SMTP_PUERTO" servicio@ahora.local "$RUN/api" > "$RUN/api.log" 2>&1 &
echo $! > "$RUN/api.pid"

export MONO_IOMAP=all MONO_EVENTLOG_TYPE="local:$RUN/eventlog" AHORA_IMPRESORAS="$RUN/impresoras"
mono-service -l:"$RUN/servicio.lock" -d:"$PWD/src/bin/Debug/net48" "$PWD/src/bin/Debug/net48/App.exe"

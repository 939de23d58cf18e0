# Starts the stand-ins for the outside servers on loopback, for the tests (bash; run after the build):
#   source stubs/run-standins.sh      ... tests ...      stop_standins   (also run on the shell's EXIT)
# - ASVApiServer (HTTP API in front of ASV) on http://127.0.0.1:17178, API token INVTOKEN, answering
#   from database asv (made here from stubs/ASVApiServer/asv.sql; PostgreSQL on 127.0.0.1, role inventory)
# - InvServiceServer (WCF IService1) on http://127.0.0.1:18733/InvService (the address in the App.configs)
# - SMTP (stubs/smtp/run_smtp.py, Debian's python3-aiosmtpd) on localhost:2525, STARTTLS, login
#   bibliothek@schule.example / geheim; its self-signed certificate is made trusted for the test host's Mono
# Exports INVENTORY_STUBRUN: the folder with the servers' logs (logs/), received mails (mail/*.eml),
# the WCF stand-in's covers/uploads (invservice/) and the SMTP certificate (cert/).

stop_standins() {
  local pid
  for pid in ${_standin_pids:-}; do kill "$pid" 2>/dev/null || true; done
  for pid in ${_standin_pids:-}; do wait "$pid" 2>/dev/null || true; done
  _standin_pids=
}

_standins_start() {
  local root run port i pid
  root=$(cd "$(dirname "${BASH_SOURCE[0]}")/.." && pwd)
  run=${INVENTORY_STUBRUN:-$(mktemp -d /tmp/inventory-stubrun.XXXXXX)}
  mkdir -p "$run/logs" "$run/mail" "$run/cert" "$run/invservice"

  for i in ASVApiServer InvServiceServer; do
    [ -f "$root/stubs/$i/bin/Debug/net48/$i.exe" ] || { echo "stand-ins: stubs/$i is not built (dotnet build WpfInventory.sln)" >&2; return 1; }
  done
  for port in 17178 18733 2525; do
    if (exec 3<>"/dev/tcp/127.0.0.1/$port") 2>/dev/null; then
      echo "stand-ins: port $port is already in use" >&2; return 1
    fi
  done

  # the ASV-like database (asv.sql drops and re-makes schema asv)
  if [ "$(PGPASSWORD=inventory psql -h 127.0.0.1 -U inventory -d postgres -qtAc "SELECT 1 FROM pg_database WHERE datname='asv'")" != 1 ]; then
    PGPASSWORD=inventory psql -h 127.0.0.1 -U inventory -d postgres -qc "CREATE DATABASE asv" || return 1
  fi
  PGPASSWORD=inventory psql -h 127.0.0.1 -U inventory -d asv -q -v ON_ERROR_STOP=1 \
    -f "$root/stubs/ASVApiServer/asv.sql" >"$run/logs/asv-sql.log" 2>&1 || { cat "$run/logs/asv-sql.log" >&2; return 1; }

  if ! dpkg -s python3-aiosmtpd >/dev/null 2>&1; then
    apt-get update -qq >/dev/null && DEBIAN_FRONTEND=noninteractive apt-get install -y -qq python3-aiosmtpd >/dev/null || return 1
  fi

  mono "$root/stubs/ASVApiServer/bin/Debug/net48/ASVApiServer.exe" http://127.0.0.1:17178/ \
    "Server=127.0.0.1;Port=5432;Database=asv;User Id=inventory;Password=inventory" INVTOKEN >"$run/logs/asvapi.log" 2>&1 &
  _standin_pids="$_standin_pids $!"
  mono "$root/stubs/InvServiceServer/bin/Debug/net48/InvServiceServer.exe" http://127.0.0.1:18733/InvService \
    "$run/invservice" >"$run/logs/invservice.log" 2>&1 &
  _standin_pids="$_standin_pids $!"
  /usr/bin/python3 "$root/stubs/smtp/run_smtp.py" --host 127.0.0.1 --port 2525 --maildir "$run/mail" \
    --certdir "$run/cert" --user bibliothek@schule.example --password geheim >"$run/logs/smtp.log" 2>&1 &
  _standin_pids="$_standin_pids $!"

  for port in 17178 18733 2525; do
    for i in $(seq 120); do
      (exec 3<>"/dev/tcp/127.0.0.1/$port") 2>/dev/null && break
      for pid in $_standin_pids; do
        kill -0 "$pid" 2>/dev/null || { echo "stand-ins: a server stopped, see $run/logs" >&2; tail -5 "$run"/logs/*.log >&2; stop_standins; return 1; }
      done
      sleep 0.25
    done
    (exec 3<>"/dev/tcp/127.0.0.1/$port") 2>/dev/null || { echo "stand-ins: nothing listens on $port, see $run/logs" >&2; stop_standins; return 1; }
  done

  # Mono checks the SMTP certificate against the user's store; the test host runs with the HOME of
  # tests/InventoryTests/InventoryTests.runsettings, so it goes there (not into the caller's store:
  # cert-sync --user replaces the whole trusted list with the file given). Twice: a certificate of an
  # earlier run with the same subject is only taken out by the first call.
  for i in 1 2; do
    mkdir -p /tmp/inventory-tests-home && HOME=/tmp/inventory-tests-home cert-sync --quiet --user "$run/cert/smtp-cert.pem" >/dev/null 2>&1 ||
      { echo "stand-ins: cert-sync failed" >&2; stop_standins; return 1; }
  done

  export INVENTORY_STUBRUN=$run
  echo "stand-ins up (ASV API :17178, WCF :18733, SMTP :2525), files in $run"
}

_standin_pids=
_standins_start || { stop_standins; return 1 2>/dev/null || exit 1; }
trap stop_standins EXIT

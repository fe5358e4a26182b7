#!/usr/bin/env bash
# Sets this machine up for HSSP Prime under Mono with its stand-ins (README.md), then
#   bash stubs/run.sh start   starts the program, on the current display or under Xvfb;
#   bash stubs/run.sh test    builds and runs the tests under Xvfb.
# Either way it stops the website stand-in it started when it ends.
set -euo pipefail
mode=${1:-start}
root=$(cd "$(dirname "$0")/.." && pwd)
run="$root/.run"
# /etc/hosts, the machine's Mono trust store and port 443 need root.
[ "$(id -u)" -eq 0 ] || exec sudo -E bash "$0" "$@"

# The website names point at this machine before anything else runs: lanverex.co.za is a real
# domain that must never be reached.
for host in lanverex.example triggers.example lanverex.co.za; do
  awk -v h="$host" '$1 == "127.0.0.1" { for (i = 2; i <= NF; i++) if ($i == h) found = 1 } END { exit !found }' /etc/hosts ||
    echo "127.0.0.1 $host" >> /etc/hosts
done

need=()
[ -e /usr/lib/mono/4.5/System.Windows.Forms.dll ] && command -v cert-sync >/dev/null || need+=(mono-complete)
command -v xvfb-run >/dev/null || need+=(xvfb xauth)
command -v openssl >/dev/null || need+=(openssl)
command -v gcc >/dev/null || need+=(gcc)
command -v curl >/dev/null || need+=(curl)
if [ ${#need[@]} -gt 0 ]; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq "${need[@]}" >/dev/null
fi

mkdir -p "$run/native"
# A self-signed certificate for the three names, trusted in Mono's machine store, which serves any
# HOME; the system's own authorities stay trusted. Mono files a certificate under its subject's
# hash, so each one gets a subject of its own.
if [ ! -s "$run/site.crt" ]; then
  openssl req -x509 -newkey rsa:2048 -nodes -days 825 -subj "/CN=HSSP Prime website stand-in $(openssl rand -hex 4)" \
    -addext "subjectAltName=DNS:lanverex.example,DNS:triggers.example,DNS:lanverex.co.za" \
    -addext "basicConstraints=critical,CA:TRUE" -keyout "$run/site.key" -out "$run/site.crt" 2>/dev/null
fi
cat /etc/ssl/certs/ca-certificates.crt "$run/site.crt" > "$run/trust.crt"
cert-sync --quiet "$run/trust.crt"

dotnet build "$root/src/HSSPPrime.vbproj" -c Release -nologo -v q
dotnet build "$root/stubs/Website/Website.vbproj" -c Release -nologo -v q
gcc -shared -fPIC -O2 -o "$run/native/libwinapi.so" "$root/stubs/native/winapi.c"
ln -sf libwinapi.so "$run/native/libuser32.so"
ln -sf libwinapi.so "$run/native/libcrypt32.so"

# The website stand-in; what it keeps lies in .run/website.
export HSSP_SITE_DATA="$run/website"
site_up() { curl -s -o /dev/null --max-time 2 --cacert "$run/site.crt" "https://lanverex.example/automation/?q=user"; }
site_pid=""
if ! site_up; then
  dotnet "$root/stubs/Website/bin/Release/net10.0/Website.dll" "$root/stubs/Website/users.txt" "$HSSP_SITE_DATA" \
    "$run/site.crt" "$run/site.key" > "$run/website.log" 2>&1 &
  site_pid=$!
  trap 'kill $site_pid 2>/dev/null || true' EXIT
  for _ in $(seq 60); do site_up && break; sleep 0.5; done
  site_up || { cat "$run/website.log"; exit 1; }
fi

# Mono finds user32.dll as libuser32.so and crypt32.dll as libcrypt32.so on LD_LIBRARY_PATH; it
# maps kernel32.dll to the process itself, so the stand-in is preloaded as well.
export LD_LIBRARY_PATH="$run/native${LD_LIBRARY_PATH:+:$LD_LIBRARY_PATH}"
export MONO_IOMAP=all
display=()
[ "$mode" = start ] && [ -n "${DISPLAY:-}" ] || display=(xvfb-run -a -s "-screen 0 1280x1024x24")

if [ "$mode" = start ]; then
  "${display[@]}" env LD_PRELOAD="$run/native/libwinapi.so" mono "$root/src/bin/Release/net48/HSSPPrime.exe"
else
  dotnet build "$root/tests/HSSPPrime.Tests.vbproj" -c Release -nologo -v q
  # The tests keep their own app data, away from the user's.
  rm -rf "$run/test-data"
  export XDG_DATA_HOME="$run/test-data"
  packages=$(dotnet nuget locals global-packages --list | sed 's/^global-packages: //')
  set +e
  timeout 1800 "${display[@]}" env LD_PRELOAD="$run/native/libwinapi.so" mono "$packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" \
    "$root/tests/bin/Release/net48/HSSPPrime.Tests.dll" -noshadow -parallel none | tee "$run/test.log"
  status=${PIPESTATUS[0]}
  set -e
  sed -nE 's/.*Total: ([0-9]+), Errors: ([0-9]+), Failed: ([0-9]+).*/\1 \2 \3/p' "$run/test.log" | tail -n 1 |
    while read -r total errors failed; do echo "$((total - errors - failed)) passed, $((errors + failed)) failed"; done
  exit "$status"
fi

#!/usr/bin/env bash
# Starts the niconico stand-in (Program.cs) on 127.0.0.1:443 for the three names nicolive2OBS calls:
# a local CA (named anew each time: Mono's store keeps the CAs it was given before) and certificate,
# the CA trusted (update-ca-certificates also syncs Mono's store),
# the names in /etc/hosts, then the server, once, waiting until it answers.
set -eu
cd "$(dirname "$0")"
names="secure.nicovideo.jp watch.live.nicovideo.jp live.nicovideo.jp"
if [ ! -f certs/server.crt ]; then
  mkdir -p certs
  openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj "/CN=niconico stand-in CA $(date +%s%N)" -keyout certs/ca.key -out certs/ca.crt 2>/dev/null
  openssl req -newkey rsa:2048 -nodes -subj "/CN=nicovideo.jp" -keyout certs/server.key -out certs/server.csr 2>/dev/null
  echo "subjectAltName=DNS:${names// /,DNS:}" > certs/san.cnf
  openssl x509 -req -in certs/server.csr -CA certs/ca.crt -CAkey certs/ca.key -CAcreateserial -days 3650 -extfile certs/san.cnf -out certs/server.crt 2>/dev/null
fi
cp certs/ca.crt /usr/local/share/ca-certificates/niconico-stand-in.crt
update-ca-certificates >/dev/null 2>&1
hosts=$(grep -v '# niconico stand-in$' /etc/hosts)
printf '%s\n127.0.0.1 %s # niconico stand-in\n' "$hosts" "$names" > /etc/hosts
dotnet build -c Release -o out -v q -nologo >/dev/null
pkill -f 'dotnet out/niconico.dll' || true
nohup dotnet out/niconico.dll > server.log 2>&1 &
for _ in $(seq 60); do
  curl -fs -o /dev/null https://watch.live.nicovideo.jp/api/getplayerstatus?v=co1 && echo "niconico stand-in answers on 127.0.0.1:443" && exit 0
  sleep 1
done
echo "niconico stand-in did not answer; see stubs/niconico/server.log" >&2
exit 1

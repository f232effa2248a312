#!/usr/bin/env bash
# Starts the site on http://127.0.0.1:8080/ with everything it needs on this machine (MariaDB in
# place of SQL Server, a Samba domain controller in place of Active Directory, fastcgi-mono-server4
# and nginx in place of IIS) and stays up until stopped.
# "./start.sh test" starts the same, runs the tests against it and stops what it started.
set -euo pipefail
cd "$(dirname "$0")"
top=$PWD run=$PWD/.run

pkgs="mono-complete mono-fastcgi-server4 nginx-light mariadb-server samba-ad-dc ldap-utils oathtool"
dpkg -s $pkgs >/dev/null 2>&1 || { apt-get update && DEBIAN_FRONTEND=noninteractive apt-get install -y $pkgs; }
dotnet build src/App.vbproj -nologo -v:q

rm -rf "$run" && mkdir -p "$run/nginx-tmp"
trap 'kill $(jobs -p) 2>/dev/null; wait' EXIT

# The sample accounts: name, password (README.md).
accounts=('corp\jdoe' 'Jdoe-pass1' 'corp\jsmith' 'Jsmith-pass1' 'lab\mlee' 'Mlee-pass1' alice alice-pw bob bob-pw carol carol-pw)

# MariaDB with the schema and the sample data.
mariadb-install-db --datadir="$run/db" --user=root >/dev/null
mariadbd --datadir="$run/db" --user=root --socket="$run/db.sock" --port=3307 --bind-address=127.0.0.1 \
    --sql-mode=MSSQL --skip-log-bin --log-error="$run/db.log" &
until mariadb -S "$run/db.sock" -e '' 2>/dev/null; do sleep 0.5; done
mariadb -S "$run/db.sock" -e "CREATE DATABASE passwordstate; CREATE USER passwordstate@'127.0.0.1' IDENTIFIED BY 'passwordstate'; GRANT ALL ON passwordstate.* TO passwordstate@'127.0.0.1';"
cat src/App_Data/schema.sql src/App_Data/sample-data.sql | mariadb -S "$run/db.sock" passwordstate

# The domain CORP with its accounts.
smb="$run/samba/etc/smb.conf"
samba-tool domain provision --targetdir="$run/samba" --realm=CORP.LOCAL --domain=CORP --server-role=dc \
    --dns-backend=NONE --adminpass='Admin-pass1' --host-ip=127.0.0.1 \
    --option="interfaces = lo" --option="bind interfaces only = yes" >/dev/null 2>&1
sed -i 's/^\[global\]$/&\n\tldap server require strong auth = no/' "$smb"
for ((i = 0; i < ${#accounts[@]}; i += 2)); do
    if [[ ${accounts[i]} == corp\\* ]]; then samba-tool user add "${accounts[i]#corp\\}" "${accounts[i+1]}" -s "$smb" >/dev/null; fi
done
samba -s "$smb" -i -M single >"$run/samba.log" 2>&1 &

# Mono serves the pages, nginx asks for the Windows name and password.
for ((i = 0; i < ${#accounts[@]}; i += 2)); do
    echo "${accounts[i]}:$(openssl passwd -apr1 "${accounts[i+1]}")"
done >"$run/htpasswd"
fastcgi-mono-server4 /applications=/:"$top/src/" /socket=tcp:127.0.0.1:9000 >"$run/mono.log" 2>&1 &
nginx -p "$top/" -c "$top/nginx.conf" &
until (exec 3<>/dev/tcp/127.0.0.1/8080 && exec 4<>/dev/tcp/127.0.0.1/9000 && exec 5<>/dev/tcp/127.0.0.1/389) 2>/dev/null; do
    sleep 0.5
done
echo "Serving http://127.0.0.1:8080/"

if [[ ${1-} == test ]]; then
    dotnet test tests
else
    wait
fi

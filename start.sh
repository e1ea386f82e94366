#!/bin/bash
# Builds the site and the stand-ins, then starts them: the SMTP server, the whois servers, the SQL
# Server stand-in, fastcgi-mono-server4 and nginx. The site is at http://127.0.0.1:8080/.
# Their PIDs go to run/pids; stop them with: kill $(cat run/pids)
set -e
cd "$(dirname "$0")"
root=$PWD
mkdir -p run
for project in src/App.vbproj stubs/whois/Whois.vbproj stubs/tds/Tds.vbproj; do
    dotnet build -nologo -v q "$project"
done
grep -q '[[:space:]]MyMailServer$' /etc/hosts || echo '127.0.0.1 MyMailServer' >> /etc/hosts
[ -f src/whois.mdb ] || sqlite3 src/whois.mdb < src/whois.sql
export MONO_IOMAP=all
: > run/pids
start() { "$@" & echo $! >> run/pids; }
start python3 -u -m smtpd -n -c DebuggingServer 127.0.0.1:25 > run/smtp.log 2>&1
start mono stubs/whois/bin/Whois.exe 127.0.0.1 stubs/whois/registry.txt > run/whois-registry.log 2>&1
start mono stubs/whois/bin/Whois.exe 127.0.0.2 stubs/whois/registrar.txt > run/whois-registrar.log 2>&1
start mono stubs/tds/bin/Tds.exe src/DorbevelUnited.sql > run/tds.log 2>&1
PATH="$root/stubs:$PATH" start fastcgi-mono-server4 /applications=/:"$root/src" /socket=tcp:127.0.0.1:9000 > run/fastcgi.log 2>&1
cat > run/nginx.conf <<NGINX
daemon off;
pid $root/run/nginx.pid;
error_log $root/run/nginx.log;
events {}
http {
    access_log off;
    server {
        listen 127.0.0.1:8080;
        root $root/src;
        location / {
            fastcgi_pass 127.0.0.1:9000;
            include /etc/nginx/fastcgi_params;
            fastcgi_param PATH_INFO "";
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
        }
    }
}
NGINX
start nginx -c "$root/run/nginx.conf"
# The first request compiles the site's pages; wait for it.
for i in $(seq 60); do
    curl -sf -o /dev/null --max-time 60 http://127.0.0.1:8080/default.aspx && break
    sleep 1
done
echo "Site at http://127.0.0.1:8080/default.aspx; stop with: kill \$(cat run/pids)"

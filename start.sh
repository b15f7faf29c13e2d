#!/bin/bash
# Sets up this machine (Debian, as root): the packages, PostgreSQL started, the database with the sample data where it is new;
# then serves the site.
set -e
cd "$(dirname "$0")"
packages="curl mono-devel mono-fastcgi-server4 nginx-light postgresql"
dpkg -s $packages >/dev/null 2>&1 || { apt-get update; DEBIAN_FRONTEND=noninteractive apt-get install -y $packages; }
# Where no server answers, a pid or lock file left by one that was stopped is stale (its pid may be another process's now).
pg_isready -q || { rm -f /var/lib/postgresql/15/main/postmaster.pid /run/postgresql/.s.PGSQL.5432.lock; pg_ctlcluster 15 main start; }
if ! su postgres -c "psql -tAc \"select 1 from pg_database where datname = 'pharmacy'\"" | grep -q 1; then
  su postgres -c "psql -qc \"create role pharmacy login password 'pharmacy'\"; createdb -O pharmacy pharmacy"
  PGPASSWORD=pharmacy psql -h 127.0.0.1 -U pharmacy -q -v ON_ERROR_STOP=1 -f db/schema.sql -f db/sample.sql pharmacy
fi
# The site at http://127.0.0.1:8080/, with the sign-in stand-in beside the page.
(cd src && npm install --no-audit --no-fund)
dotnet build src
ln -sf ../stubs/SignIn.aspx src/SignIn.aspx
mkdir -p run
cat > run/nginx.conf <<END
pid $PWD/run/nginx.pid; error_log $PWD/run/nginx.log; events {}
http { server { listen 127.0.0.1:8080; location / { root $PWD/src; fastcgi_pass 127.0.0.1:9000; include /etc/nginx/fastcgi_params;
  fastcgi_param PATH_INFO ""; fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name; } } }
END
pkill -f "fastcgi-mono-server4 /applications=/:$PWD/src|nginx -c $PWD/run" || true
PATH=$PWD/stubs:$PATH setsid fastcgi-mono-server4 /applications=/:$PWD/src /socket=tcp:127.0.0.1:9000 > run/mono.log 2>&1 &
nginx -c $PWD/run/nginx.conf
for i in $(seq 120); do
  [ "$(curl -so /dev/null -w '%{http_code}' http://127.0.0.1:8080/SignIn.aspx)" = 302 ] && echo "Serving http://127.0.0.1:8080/" && exit
  sleep 1
done
echo "The site did not start: see run/"; exit 1

#!/usr/bin/env bash
# The downloader's example: serves two files of random bytes with nginx on 127.0.0.1:8081 from
# run/www, downloads them (plus one missing file) into run/downloads/ and compares the results.
set -u
cd "$(dirname "$0")/.."
run=$PWD/run
mkdir -p "$run/www" "$run/nginx" "$run/downloads"
rm -f "$run"/downloads/*
head -c 30000 /dev/urandom > "$run/www/roast-log.bin"
head -c 5000 /dev/urandom > "$run/www/profile.bin"
head -c 1000 "$run/www/profile.bin" > "$run/downloads/profile.bin"  # a partial file to complete
cat > "$run/nginx/nginx.conf" <<CONF
daemon off; master_process off; pid $run/nginx/nginx.pid; error_log $run/nginx/error.log;
events {} http { access_log off; server { listen 127.0.0.1:8081; root $run/www; } }
CONF
/usr/sbin/nginx -p "$run/nginx" -c "$run/nginx/nginx.conf" &
nginx=$!
sleep 1
bash examples/run.sh download "$run/downloads/" \
    http://127.0.0.1:8081/roast-log.bin http://127.0.0.1:8081/profile.bin http://127.0.0.1:8081/missing.bin
kill $nginx
for f in roast-log.bin profile.bin; do
    cmp "$run/www/$f" "$run/downloads/$f" && echo "run/downloads/$f equals the server's file"
done

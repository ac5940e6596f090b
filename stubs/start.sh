#!/usr/bin/env bash
# Starts the splash as its users do, with the stand-ins: storage up, the stand-in Admin zipped and
# published as blob bpa/bpa.zip (curl with a Shared Key signature), and a run folder (out/run)
# where C:/BrewPOS/BPA is linked to the flat folder "C:\BrewPOS\BPA", the stand-in for the C: drive.
set -euo pipefail
cd "$(dirname "$0")/.."
bash stubs/storage.sh
dotnet build src -o out/app
dotnet build stubs/admin -o out/admin
rm -f out/bpa.zip && (cd out/admin && python3 -m zipfile -c ../bpa.zip "BrewPOS Admin.exe")
account=devstoreaccount1 url=https://devstoreaccount1.blob.core.windows.net
key=$(sed -n 's:.*<AZKey>\(.*\)</AZKey>.*:\1:p' src/Keys.xml | base64 -d | od -An -tx1 | tr -d ' \n')
now=$(TZ=GMT date '+%a, %d %b %Y %H:%M:%S GMT') ms="x-ms-date:$now\nx-ms-version:2018-03-28"
auth() { echo "Authorization: SharedKey $account:$(printf "$1" | openssl dgst -sha256 -mac HMAC -macopt "hexkey:$key" -binary | base64 -w0)"; }
curl -sS -o /dev/null -X PUT "$url/bpa?restype=container" -H "x-ms-date: $now" -H "x-ms-version: 2018-03-28" \
  -H "$(auth "PUT\n\n\n\n\n\n\n\n\n\n\n\n$ms\n/$account/bpa\nrestype:container")"
curl -fsS -X PUT "$url/bpa/bpa.zip" -H "x-ms-date: $now" -H "x-ms-version: 2018-03-28" -H "x-ms-blob-type: BlockBlob" \
  -H "Content-Type: application/zip" --data-binary @out/bpa.zip \
  -H "$(auth "PUT\n\n\n$(stat -c %s out/bpa.zip)\n\napplication/zip\n\n\n\n\n\n\nx-ms-blob-type:BlockBlob\n$ms\n/$account/bpa/bpa.zip")"
mkdir -p out/run/C:/BrewPOS && ln -sfn '../../C:\BrewPOS\BPA' out/run/C:/BrewPOS/BPA
cd out/run && MONO_XSYNC=1 mono ../app/BPShellAdmin.exe

#!/usr/bin/env bash
# The start command: builds if needed, starts the DMS server stand-in on 127.0.0.1, writes the settings the add-in
# reads (HKEY_CURRENT_USER\Software\OpenIMS\Settings; Mono keeps it in ~/.mono/registry) and starts the host program
# (the mail client stand-in, stubs/Host) with the add-in and a mailbox; stops the server when the host exits.
# Usage: bash run.sh [mailbox folder [subject of an Inbox mail to open without a main window]]
# Without a mailbox folder the sample stubs/mailbox is used (the host keeps changes in memory). Each run works in
# out/run/: a fresh DMS data folder dms/ and opened-urls.txt; what a run did stays there until the next run.
set -euo pipefail
mailbox=$(cd "${1:-$(dirname "$0")/stubs/mailbox}" && pwd)
shift || true
cd "$(dirname "$0")"
root=$(pwd)
if [ ! -f out/.built ] || [ -n "$(find src stubs build.sh \( -name obj -o -name bin \) -prune -o -type f -newer out/.built -print -quit)" ]; then
  bash build.sh
  touch out/.built
fi
run="$root/out/run"
rm -rf "$run"
mkdir -p "$run"
export MONO_IOMAP=all
port=8765
while (exec 3<>"/dev/tcp/127.0.0.1/$port") 2>/dev/null; do port=$((port + 1)); done
mono out/DmsServer.exe "$port" "$run/dms" &
server=$!
trap 'kill "$server" 2>/dev/null || true' EXIT
for _ in $(seq 50); do (exec 3<>"/dev/tcp/127.0.0.1/$port") 2>/dev/null && break; sleep 0.2; done

# The seeded user (stubs/DmsServer/seed.txt); values of other names (panel visibility, width, ...) are kept.
regdir="$HOME/.mono/registry/CurrentUser/software/openims/settings"
mkdir -p "$regdir"
xml() { sed -e 's/&/\&amp;/g' -e 's/</\&lt;/g' -e 's/>/\&gt;/g' <<< "$1"; }
{
  echo "<values>"
  if [ -f "$regdir/values.xml" ]; then
    tr '\n' ' ' < "$regdir/values.xml" | grep -oE '<value [^>]*(/>|>[^<]*</value>)' \
      | grep -vE 'name="(Server|Key|UserName|SuperGroup|OpenIMSExec)"' || true
  fi
  for kv in "Server=127.0.0.1:$port" "Key=demo-key-123" "UserName=jan" "SuperGroup=openims" \
            "OpenIMSExec=mono $root/out/TransferAgent.exe %1"; do
    echo "<value name=\"${kv%%=*}\" type=\"string\">$(xml "${kv#*=}")</value>"
  done
  echo "</values>"
} > "$run/values.xml"
mv "$run/values.xml" "$regdir/values.xml"

# A desktop without a URL opener gets the stand-in that records the URLs ("Go to DMS", a pane folder's page).
if ! command -v xdg-open > /dev/null; then
  export PATH="$root/stubs/bin:$PATH" URL_OPENER_LOG="$run/opened-urls.txt"
fi
echo "DMS server stand-in on 127.0.0.1:$port, data in $run/dms; mailbox $mailbox"
mono out/Host.exe out/Outlook_Integration2010.dll "$mailbox" "$@"

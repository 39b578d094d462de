#!/usr/bin/env bash
# MailEnable's stand-in: MailEnable is a whole mail server and is not rebuilt here. This script
# does its part only: it registers MailEnable's two directories in Mono's registry, queues one
# message (command file and message file) as a connector does, puts SNIMTA's shipped files into
# <Program Directory>/SNIMTA where they are missing, and starts SNIMTA as MailEnable does.
# SNIMTA decides everything.
# Usage: stubs/mailenable.sh FOLDER CONNECTOR MESSAGEID COMMANDFILE MESSAGEFILE
# FOLDER gets Data/, Program/, registry/ and eventlog/. SNIMTA_EXE names another SNIMTA.exe.
set -eu
[ $# -eq 5 ] || { sed -n 7,8p "$0" >&2; exit 2; }
root=$(cd "$(dirname "$0")/.." && pwd)
exe=${SNIMTA_EXE:-$root/src/bin/Debug/net48/SNIMTA.exe}
mkdir -p "$1"
folder=$(cd "$1" && pwd)
connector=$2 id=$3

key="$folder/registry/LocalMachine/software/mail enable/mail enable"
mkdir -p "$key"
cat >"$key/values.xml" <<XML
<values>
<value name="Data Directory" type="string">$folder/Data</value>
<value name="Program Directory" type="string">$folder/Program</value>
</values>
XML

# Windows paths ignore case and Mono's here do not: SNIMTA asks for the connector in lower case.
queue="$folder/Data/QUEUES/$(printf %s "$connector" | tr '[:upper:]' '[:lower:]')/Inbound"
mkdir -p "$queue/Messages" "$folder/Program/SNIMTA"
cp "$4" "$queue/$id"
cp "$5" "$queue/Messages/$id"
for f in "$root"/src/SNIMTA/*; do
  [ -e "$folder/Program/SNIMTA/${f##*/}" ] || cp "$f" "$folder/Program/SNIMTA/"
done

MONO_IOMAP=all MONO_REGISTRY_PATH="$folder/registry" MONO_EVENTLOG_TYPE="local:$folder/eventlog" \
  mono "$exe" "$id" "$connector"

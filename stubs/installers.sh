#!/bin/sh
# A stand-in for WAR's and CUP's installers: it writes into Mono's registry at $MONO_REGISTRY_PATH
# the keys that they leave in the Windows registry. CUP's key always, naming stubs/cup; WAR's keys
# only when its VERSION and CODEBASE (a file:/// URL of WAR's DLL) are given.
# Usage: MONO_REGISTRY_PATH=DIR installers.sh [VERSION CODEBASE]
set -e
: "${MONO_REGISTRY_PATH:?must name the folder of Mono's registry}"
stubs=$(cd "$(dirname "$0")" && pwd)
key() {
    mkdir -p "$MONO_REGISTRY_PATH/$1"
    value=$(printf '%s' "$3" | sed 's/&/\&amp;/g; s/</\&lt;/g; s/>/\&gt;/g')
    printf '<values><value name="%s" type="string">%s</value></values>\n' "$2" "$value" > "$MONO_REGISTRY_PATH/$1/values.xml"
}
key LocalMachine/software/cup "" "$stubs/cup"
[ $# -eq 2 ] || exit 0
war="ClassesRoot/clsid/{0be9ccfd-29b4-4a42-b34e-76f5fe9b6bb4}"
key "$war/capedescription" ComponentVersion "$1"
key "$war/inprocserver32/$(printf '%s' "$1" | tr 'A-Z' 'a-z')" CodeBase "$2"

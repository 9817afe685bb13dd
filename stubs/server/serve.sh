#!/usr/bin/env bash
# The update-server stand-in: serves a copy of www/ (the package list, the packages' catalogues, the
# update files, a readme and the EULA), made in the temporary folder, on 127.0.0.1:PORT in the
# foreground.   Usage: serve.sh PORT
# First it builds what the catalogues link (Installer.exe, Viewer.dll 1.0.0.0 and 1.1.0.0), writes
# the catalogues from catalogues/ with the server's address and the files' sizes filled in (Tools
# raw-deflated, as a Compressed package), and lays out this machine's "installed" state:
#   Demo Viewer (Generic): Viewer.dll 1.0.0.0 in {tmp}/quarorio-demo/Viewer, 1.1.0.0 served: out of date
#   Demo Data (VerFile):   Data_2.0.0.txt in {tmp}/quarorio-demo/Data, the same served: up to date
#   Demo Tool (Setup):     its uninstall key (Mono's registry of the user) removed: not installed
set -euo pipefail
port=${1:?usage: serve.sh PORT}
here=$(cd "$(dirname "$0")" && pwd)
www=${TMPDIR:-/tmp}/quarorio-www-$port
rm -rf "$www"
cp -r "$here/www" "$www"
base=http://127.0.0.1:$port
installed=${TMPDIR:-/tmp}/quarorio-demo

build() { dotnet build "$@" -c Release -nologo -v q; }
[ -f "$here/../Installer/bin/Release/net48/Installer.exe" ] || build "$here/../Installer/Installer.vbproj"
cp "$here/../Installer/bin/Release/net48/Installer.exe" "$www/files/"
for version in 1.0.0.0 1.1.0.0; do
    [ -f "$here/Viewer/bin/$version/Viewer.dll" ] || build "$here/Viewer/Viewer.vbproj" -p:Version=$version -o "$here/Viewer/bin/$version"
done
cp "$here/Viewer/bin/1.1.0.0/Viewer.dll" "$www/files/"

# Prints a catalogue with @BASE@ replaced by the server's address and @SIZE:file@ by the size of
# www/file.
fill() {
    local text
    text=$(<"$here/catalogues/$1")
    text=${text//@BASE@/$base}
    while [[ $text =~ @SIZE:([^@]*)@ ]]; do
        text=${text//"${BASH_REMATCH[0]}"/$(stat -c %s "$www/${BASH_REMATCH[1]}")}
    done
    printf '%s\n' "$text"
}
fill PackageList.pkl > "$www/PackageList.pkl"
fill Setups.xml > "$www/Setups.xml"
fill Tools.xml | python3 -c 'import sys, zlib
c = zlib.compressobj(9, zlib.DEFLATED, -15)
sys.stdout.buffer.write(c.compress(sys.stdin.buffer.read()) + c.flush())' > "$www/Tools.pkg"

rm -rf "$installed"
mkdir -p "$installed/Viewer" "$installed/Data"
cp "$here/Viewer/bin/1.0.0.0/Viewer.dll" "$installed/Viewer/"
cp "$www/files/Data_2.0.0.txt" "$installed/Data/"
rm -rf "$HOME/.mono/registry/CurrentUser/software/microsoft/windows/currentversion/uninstall/quaroriodemotool"

exec python3 -m http.server --bind 127.0.0.1 "$port" --directory "$www"

#!/usr/bin/env bash
# Installs the client scripts listed in 001_alrotix/package.json from npm and copies the files the
# pages load into the web root, 001_alrotix/src/lib/<package>/ (generated; not kept in git).
# Pages reference them as ~/lib/<package>/<file>. Run from anywhere: bash 001_alrotix/copy-lib.sh
set -euo pipefail
here="$(cd "$(dirname "${BASH_SOURCE[0]}")" && pwd)"
nm="$here/node_modules"
lib="$here/src/lib"

npm install --prefix "$here" --no-audit --no-fund --loglevel=error

copy() { # copy <package> <file in package> [<file> ...]
    local pkg="$1"; shift
    mkdir -p "$lib/$pkg"
    local f
    for f in "$@"; do
        cp "$nm/$pkg/$f" "$lib/$pkg/"
    done
}

rm -rf "$lib"
copy jquery              dist/jquery.min.js
copy select2             dist/js/select2.min.js dist/css/select2.min.css
copy jquery.maskedinput  src/jquery.maskedinput.js
copy jscrollpane         script/jquery.jscrollpane.min.js style/jquery.jscrollpane.css
copy jquery-mousewheel   jquery.mousewheel.js
echo "client scripts copied to $lib"

#!/usr/bin/env bash
# Stand-in release server, part 2: a static file server on 127.0.0.1 for the folder fill.sh filled.
# Usage: serve.sh FOLDER PORT
exec python3 -m http.server "$2" --bind 127.0.0.1 --directory "$1"

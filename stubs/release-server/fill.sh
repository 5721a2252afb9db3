#!/usr/bin/env bash
# Stand-in release server, part 1: fills a folder with what Music Minder downloads, made from the
# built stand-ins (dotnet build Zenratro.sln first):
#   ffmpeg-release-essentials.zip   ffmpeg.exe and ffprobe.exe (stubs/ffmpeg) in a nested folder
#   latest.json                     an rsgain release listing (tag_name, assets, browser_download_url)
#   rsgain-<version>-win64.zip      the rsgain stand-in (stubs/rsgain)
# Usage: fill.sh FOLDER PORT   (PORT: where serve.sh will serve FOLDER on 127.0.0.1)
set -euo pipefail
STUBS="$(cd "$(dirname "$0")/.." && pwd)"
FOLDER="$1"; PORT="$2"
mkdir -p "$FOLDER"
FFMPEG="$STUBS/ffmpeg/bin/Debug/net48"
RSGAIN="$STUBS/rsgain/bin/Debug/net48"
VERSION=$(mono "$RSGAIN/rsgain.exe" --version | awk '{print $2}')
python3 - "$FOLDER" "$PORT" "$VERSION" "$FFMPEG" "$RSGAIN" <<'PY'
import json, sys, zipfile, os
folder, port, version, ffmpeg, rsgain = sys.argv[1:]
with zipfile.ZipFile(os.path.join(folder, "ffmpeg-release-essentials.zip"), "w") as z:
    z.write(os.path.join(ffmpeg, "ffmpeg.exe"), "ffmpeg-essentials_build/bin/ffmpeg.exe")
    z.write(os.path.join(ffmpeg, "ffmpeg.exe"), "ffmpeg-essentials_build/bin/ffprobe.exe")
    z.writestr("ffmpeg-essentials_build/LICENSE", "Stand-in: runs Debian's ffmpeg.\n")
name = f"rsgain-{version}-win64"
with zipfile.ZipFile(os.path.join(folder, name + ".zip"), "w") as z:
    for f in ("rsgain.exe", "TagLibSharp.dll"):
        z.write(os.path.join(rsgain, f), f"{name}/{f}")
with open(os.path.join(folder, "latest.json"), "w") as f:
    json.dump({"tag_name": "v" + version, "assets": [{"name": name + ".zip",
               "browser_download_url": f"http://127.0.0.1:{port}/{name}.zip"}]}, f)
PY

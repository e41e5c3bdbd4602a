#!/bin/sh
# Stand-in for the Stereo Tool native library: builds stereotool.c with gcc as
# stereotool/x64/libStereoTool_intel64.so under the folder given (default: this folder's out/).
# 004_StereoToolWrapper's build runs it and copies the library beside every program that uses it.
set -e
here="$(cd "$(dirname "$0")" && pwd)"
out="${1:-$here/out}"
mkdir -p "$out/stereotool/x64"
gcc -shared -fPIC -O2 -Wall -pthread -o "$out/stereotool/x64/libStereoTool_intel64.so" "$here/stereotool.c"

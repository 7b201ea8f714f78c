#!/usr/bin/env bash
# Builds the native stand-ins for user32.dll and winmm.dll (see README) into stubs/native/lib.
set -e
cd "$(dirname "$0")"
mkdir -p lib
gcc -shared -fPIC -O2 -Wall -o lib/libuser32.so user32.c -lX11 -lXtst
gcc -shared -fPIC -O2 -Wall -o lib/libwinmm.so winmm.c -lpthread

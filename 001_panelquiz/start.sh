#!/usr/bin/env bash
# Builds the photo quiz and opens it under Mono; under xvfb-run where there is no display.
set -e
cd "$(dirname "$0")/src"
dotnet build -nologo -v q
cd bin/Debug/net48
# Form1 opens c:\neko.jpg, under Mono on Linux a file of that name in the working folder.
cp ../../../neko.jpg 'c:\neko.jpg'
if [ -n "${DISPLAY:-}" ]; then exec mono panelquiz.exe; else exec xvfb-run -a mono panelquiz.exe; fi

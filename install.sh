#!/usr/bin/env bash
# Installs what building, running and testing need on a new Debian machine that has the .NET SDK
# and gcc: Mono with Windows Forms, libgdiplus and Xvfb (run as root).
set -e
export DEBIAN_FRONTEND=noninteractive
apt-get update -qq
apt-get install -y -qq mono-runtime mono-devel libmono-system-windows-forms4.0-cil libgdiplus \
    xvfb xauth make >/dev/null

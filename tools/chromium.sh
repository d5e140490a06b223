#!/usr/bin/env bash
# Installs Debian's chromium where it is missing; the PDF ticket report runs it (Browser:ExecutablePath).
set -euo pipefail
command -v chromium >/dev/null || (apt-get update -qq && DEBIAN_FRONTEND=noninteractive apt-get install -y -qq chromium >/dev/null)

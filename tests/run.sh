#!/usr/bin/env bash
# Builds everything and runs the tests on a 480x800 Xvfb screen, with Mono's registry in a
# temporary folder (and the OS stand-in's state in another); prints "N passed, N failed" and keeps dotnet test's exit code.
cd "$(dirname "$0")/.."
results=$(mktemp -d)
export MONO_REGISTRY_PATH=$(mktemp -d) COREDLL_STATE=$(mktemp -d) MONO_IOMAP=all
xvfb-run -a -s "-noreset -screen 0 480x800x24" dotnet test tests/PowerRadio.Tests \
    --logger "trx;LogFileName=$results/results.trx" "$@"
rc=$?
python3 - "$results/results.trx" <<'PY'
import re, sys
try:
    s = open(sys.argv[1]).read()
    m = re.search(r'<Counters [^>]*', s)
    get = lambda k: int(re.search(k + r'="(\d+)"', m.group(0)).group(1))
    print(f"{get('passed')} passed, {get('failed')} failed")
except Exception:
    print("0 passed, 1 failed")
PY
exit $rc

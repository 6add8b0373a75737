# The phone's OS side of the start command; source it before starting the program
# (. stubs/device.sh). It exports the folder where the coredll stand-in keeps the device's state
# (clock, wake-up schedules, posted queue messages) and puts into Mono's registry the values the
# phone holds, where they are missing.
export COREDLL_STATE="${COREDLL_STATE:-$HOME/.coredll}"
mkdir -p "$COREDLL_STATE"

# reg_default KEY NAME TYPE DATA: KEY under HKLM, lower case, '/' separated (Mono's layout).
reg_default() {
    f="${MONO_REGISTRY_PATH:-/etc/mono/registry}/LocalMachine/$1/values.xml"
    grep -qF "name=\"$2\"" "$f" 2>/dev/null && return
    mkdir -p "${f%/*}"
    [ -f "$f" ] || printf '<values>\n</values>\n' > "$f"
    sed -i "s|</values>|<value name=\"$2\" type=\"$3\">$4</value>\n</values>|" "$f"
}
# The installed Compact Framework (the About box lists it) and the headset plugged in.
reg_default software/microsoft/.netcompactframework 3.5.7283.00 int 1
reg_default system/state/hardware Headset int 1
unset -f reg_default

#!/bin/sh
# z7za.exe of the programs: Debian's 7-Zip (7za), with the backslashes of their Windows paths
# turned into slashes, as MONO_IOMAP does for the programs themselves.
for a; do
    shift
    set -- "$@" "$(printf '%s' "$a" | tr '\\' '/')"
done
exec 7za "$@"

#!/bin/sh
# Stand-in for LCore, Logitech's LCD software, which the program only looks for by process name:
# a copy of sleep named LCore, since Mono names a process after its executable file.
dir=$(mktemp -d)
cp "$(command -v sleep)" "$dir/LCore"
exec "$dir/LCore" infinity

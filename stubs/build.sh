#!/bin/sh
# Builds the stand-in as libhid.so and links it under the other three names, so that all four
# share one loaded copy and its state.
cd "$(dirname "$0")" && gcc -shared -fPIC -o libhid.so hid.c && for n in setupapi user32 kernel32; do ln -sf libhid.so lib$n.so; done

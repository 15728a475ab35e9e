#!/bin/sh
# The update's setup program: records that it ran.
echo "Set up $1" >> "$(dirname "$0")/setup.log"

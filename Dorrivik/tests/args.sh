#!/bin/sh
# Stands in for ffmpeg in the tests: prints the arguments it gets.
echo "$@"

#!/bin/sh
# Stand-in for the serial device that the library talks to; the real device is outside the project.
# sh stubs/device.sh PATH makes a pseudo-terminal with socat, links it at PATH and answers every
# byte it receives with that byte plus one (0..254 become 1..255), so each reply is as long as its command.
# socat's EXEC address mangles backslashes, so the script calls itself for the tr part.
if [ "$1" = --answer ]; then exec stdbuf -o0 tr '\000-\376' '\001-\377'; fi
exec socat PTY,link="$1",raw,echo=0 EXEC:"sh $0 --answer"

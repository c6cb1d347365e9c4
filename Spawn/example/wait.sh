#!/bin/sh
# The process that the Spawn example starts and stops.
sleep 60

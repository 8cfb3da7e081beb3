# Builds every part: the native stand-ins in stubs/ with gcc, then the solution with the .NET SDK.
.PHONY: all test
all:
	@for d in stubs/*/; do if [ -f $$d/Makefile ]; then $(MAKE) -C $$d || exit 1; fi; done
	dotnet build All.slnx
# One test project at a time (-m:1): under load, acAPI's 100 ms Spread poll ticks overlap.
test: all
	xvfb-run -a dotnet test All.slnx --no-build -m:1

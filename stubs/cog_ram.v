// stand-in for the design's cog_ram.v: build copies it as it is
